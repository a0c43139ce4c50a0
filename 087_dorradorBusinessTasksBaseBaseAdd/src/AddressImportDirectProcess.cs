/*
 * Imports the rows staged in tsTempAddressImport for the current user into addresses, customers
 * and contacts, driven through the IServerProcess calls. bOpenServerProcess resets the per-client
 * counters, bGetItemList returns the staged row IDs and fills in salutation texts, bOpenBatch
 * stores the duplicate-check settings in oParams, bProcessItem handles one row, and
 * bCloseServerProcess turns the counters into a summary text. State between calls lives only in
 * client values named "AddressImportDirect_..." and in oParams, so the counters must be reset
 * before the first item. For each row, a matching address, customer or contact is reused and its
 * number is recorded as a duplicate; otherwise a new record is inserted.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Base.General;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using Extensions = dorrador.Sys.Data.Extensions;

namespace dorrador.BusinessTasks.Base.BaseAddressImport
{
    /// <summary>
    /// The class has no fields, so every value that must survive from one call to the next goes
    /// through ClientValues or the oParams object that is passed in.
    /// </summary>
    public class AddressImportDirectProcess : IServerProcess
    {
        #region IServerProcess Member

        /// <summary>
        /// Builds a semicolon-separated list of the ImportPosID values of the rows whose
        /// ImportUserInitials equal the current user, for example "12;13;17". It returns true even
        /// when no rows match; sItemList is then empty and the placeholder update is skipped.
        /// </summary>
        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            FastRecordset rs;
            // Stays false until the first ID is written, so the separator only goes between IDs
            // and never before the first one.
            Boolean bFirstItem = false;
            FastString oFastBuff;
            oFastBuff = new FastString();

            rs = DataMethods.gfrsGetFastRecordset(oClientInfo, "ImportPosID",
                                                    "tsTempAddressImport",
                                                    "ImportUserInitials=" + DataTools.gsStr2Sql((oClientInfo.oClientProperties.sCurrentUser)),
                                                    "", "",
                                                    PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rs.EOF)
            {
                if (bFirstItem) oFastBuff.bAppend(";"); else bFirstItem = true;
                // Column 0 is ImportPosID, the only column selected, read as an integer.
                oFastBuff.bAppend(rs[0].lValue);
                rs.MoveNext();
            }
            sItemList = oFastBuff.sString;

            //'Hinterlegte Platzahlter (Anrede etc.) ersetzen(nur wenn es etwas zuersetzen gilt!)
            if (!string.IsNullOrEmpty(sItemList))
                mbReplacePlaceholders(oClientInfo);

            return true;
        }

        /// <summary>
        /// Processes one staged row: sItemID is one ImportPosID from bGetItemList, and the first
        /// ";" segment of sParams is the import ID written to new addresses. It returns false only
        /// when the row is not found; failed inserts still return true and are counted in the
        /// "...Err" client values.
        /// </summary>
        public bool bProcessItem(ClientInfo oClientInfo, string sParams, dorrador.Sys.Tools.DynamicObject oParams, string sItemID)
        {
            Recordset importRs = null;
            String[] tSplit;
            String sImportId;
            int lImportPosId;
            int lCustomerId = 0, lContactId = 0;

            tSplit = StringFunctions.Split(sParams, ";");
            //' zentr. Fkt. nutzen
            sImportId = DataTypeFunctions.gsCStr(tSplit[0]);

            lImportPosId = DataTypeFunctions.glCInt(sItemID);
            importRs = DataMethods.grsGetDBRecordset(oClientInfo, "*",
                                                    "tsTempAddressImport",
                                                    "ImportPosID=" + lImportPosId,
                                                    "", "",
                                                    PublicEnums.wfEnumDataSources.wfDataSourceData);

            // A missing row is counted as an address error, because no address can be made from
            // it.
            if (importRs.EOF)
            {
                mbIncrementClientValue(oClientInfo, "AddressImportDirect_AddrCountErr");
                return false;
            }

            List<string> oVList = new List<string>();

            // Returns 0 when no matching address exists. The field list and the empty-field flag
            // come from bOpenBatch; if they were never stored, null and false are passed.
            int lAddressId = DoubleCheck.glCheckAddressExists(oClientInfo, (List<Dictionary<string, int>>)oParams.get_oProp("MainAddressFields", null), importRs, oParams.get_bProp("DoubleCheckEmtpyFields", false));

            if (lAddressId == 0)
            {
                //'neue Adresse anlegen
                lAddressId = mlCreateAddress(oClientInfo, importRs, sImportId);
                //'Fehlerbehandlung / Zähler
                if (lAddressId == 0)
                    mbIncrementClientValue(oClientInfo, "AddressImportDirect_AddrCountErr");
                else
                    mbIncrementClientValue(oClientInfo, "AddressImportDirect_AddrCountOK");
            }
            else
            {
                // A matching address is reused, and its number goes to the duplicate list in place
                // of a new record.
                string sTmp = DataMethods.gsGetDBValue(oClientInfo, "AddressNumber", "tdAddresses", "AddressID=" + lAddressId, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                oVList.Add(sTmp);
            }

            // Only a positive ID is stored, so when a creation fails the value from an earlier row
            // stays in place.
            if (lAddressId > 0)
                ClientValues.gbSetClientValue(oClientInfo, "AddressImportDirect_LastAddressId", lAddressId);

            // A customer is handled only when the row's CreateCustomer flag is nonzero; the
            // existence check runs only when there is a positive address ID.
            if (importRs.get_Fields("CreateCustomer").lValue != 0)
            {
                //'Prüfen ob bereits ein Kunde für die hinterlegte Adresse existiert

                if (lAddressId > 0)
                    lCustomerId = mlCheckCustomerExists(oClientInfo, lAddressId);

                // When 0 is returned, no customer is linked to the address yet, so one is copied
                // from a template customer.
                if (lCustomerId == 0)
                {
                    lCustomerId = mlCreateCustomerFromTemplate(oClientInfo, lAddressId, importRs);
                    if (lCustomerId == 0)
                        mbIncrementClientValue(oClientInfo, "AddressImportDirect_CustCountErr");
                    else
                        mbIncrementClientValue(oClientInfo, "AddressImportDirect_CustCountOK");
                }
                else
                {
                    // An existing customer is kept, and its number is added to the duplicate list.
                    string tmp = DataMethods.gsGetDBValue(oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" + lCustomerId, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    oVList.Add(tmp);
                }
            }

            //'Prüfen ob schon ein Ansprechpartner existiert
            int lExistingContactId = mlCheckContactExists(oClientInfo, importRs, lAddressId);
            // mlCheckContactExists returns 0 for "not found", which leads to a new contact, a
            // positive ID for a match, and -1 when the first or last name is empty. With -1
            // neither branch runs, so no contact is created and no duplicate is recorded.
            if (lExistingContactId == 0)
            {
                //' neuen Ansprechpartner anlegen

                lContactId = mlCreateContact(oClientInfo, lAddressId, importRs);

                //' Fehlerbehandlung /Zähler
                if (lContactId == 0)
                    mbIncrementClientValue(oClientInfo, "AddressImportDirect_ContactCountErr");
                else
                    mbIncrementClientValue(oClientInfo, "AddressImportDirect_ContactCountOK");
            }
            else if (lExistingContactId > 0)
            {
                // An existing contact is not counted as created; only its number is recorded.
                string sTmp = DataMethods.gsGetDBValue(oClientInfo, "ContactNumber", "tdContacts", "ContactID=" + lExistingContactId, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                oVList.Add(sTmp);
            }

            // The numbers are joined with commas and cut to 255 characters, then stored in the
            // row's Duplicates column. The total grows by the count of numbers, so one row can add
            // up to three duplicates: address, customer and contact.
            if (oVList.Count > 0)
            {
                DataMethods2.gbUpdateMemo(oClientInfo, "tsTempAddressImport", "Duplicates", StringFunctions.Left(System.String.Join(",", oVList.ToArray()), 255), "ImportPosID=" + lImportPosId);
                ClientValues.gbSetClientValue(oClientInfo, "AddressImportDirect_Duplicates", (ClientValues.glGetClientValue(oClientInfo, "AddressImportDirect_Duplicates", 0) + oVList.Count));
            }

            // The event is raised for every found row, even when inserts failed. ContactID is set
            // only for a newly created contact. CustomerID holds either the new or the existing
            // customer, or 0.
            DynamicObject evtObj = new DynamicObject();
            evtObj.set_Prop("AddressID", lAddressId);
            evtObj.set_Prop("CustomerID", lCustomerId);
            evtObj.set_Prop("ContactID", lContactId);
            evtObj.set_Prop("ImportID", sImportId);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "AddressImportDirect", "ProcessItem", "", evtObj);

            return true;
        }

        /// <summary>
        /// Reads the duplicate-check settings once per batch and keeps them in oParams, so
        /// bProcessItem does not query them for each row.
        /// </summary>
        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, dorrador.Sys.Tools.DynamicObject oParams)
        {
            oParams.set_Prop("MainAddressFields", DoubleCheck.goGetMainAddressFields(oClientInfo));
            oParams.set_Prop("DoubleCheckEmtpyFields", DoubleCheck.gbDoubleCheckEmtpyFields(oClientInfo));

            return true;
        }

        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, dorrador.Sys.Tools.DynamicObject oParams)
        {
            return true;
        }

        /// <summary>
        /// Builds the summary text from the OK counters and the duplicate count; bCancel and the
        /// error counters are not used. The result goes to the client value
        /// "AddressImportDirectProcessInfo".
        /// </summary>
        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            int lAddressOk = ClientValues.glGetClientValue(oClientInfo, "AddressImportDirect_AddrCountOK", 0);
            int lCustomerOk = ClientValues.glGetClientValue(oClientInfo, "AddressImportDirect_CustCountOK", 0);
            int lContactOk = ClientValues.glGetClientValue(oClientInfo, "AddressImportDirect_ContactCountOK", 0);
            int lDuplicates = ClientValues.glGetClientValue(oClientInfo, "AddressImportDirect_Duplicates", 0);

            // The texts are translated before the numbers are put in, so the markers $1, $2, $3,
            // $AX and $KX must stay unchanged in every translation.
            string sDisplay = Dictionary.gsTranslate(oClientInfo, "Import abgeschlossen") + StringFunctions.vbCrLf()
                                + Dictionary.gsTranslate(oClientInfo, "$1 Adresse$AX wurden importiert") + StringFunctions.vbCrLf()
                                + Dictionary.gsTranslate(oClientInfo, "$2 Kunde$KX wurden importiert") + StringFunctions.vbCrLf()
                                + Dictionary.gsTranslate(oClientInfo, "$3 Ansprechpartner wurden importiert") + StringFunctions.vbCrLf();
            // The duplicate line appears only when at least one duplicate was recorded.
            if (lDuplicates > 0)
            {
                sDisplay = sDisplay + lDuplicates + " " + Dictionary.gsTranslate(oClientInfo, "Dublette(n) gefunden") + StringFunctions.vbCrLf();
            }

            sDisplay = sDisplay + StringFunctions.vbCrLf()
                                + Dictionary.gsTranslate(oClientInfo, "Bitte prüfen Sie anhand der Liste und in den Stammdatensätzen die Richtigkeit der Datenanlage.") + StringFunctions.vbCrLf()
                                + Dictionary.gsTranslate(oClientInfo, "Der Import kann nur dann komplett zurückgesetzt werden, solange kein Datensatz verändert wurde.");

            // Each marker is replaced by its counter; the address count goes into $1, the customer
            // count into $2 and the contact count into $3.
            sDisplay = StringFunctions.Replace(sDisplay, "$1", lAddressOk, true);
            sDisplay = StringFunctions.Replace(sDisplay, "$2", lCustomerOk, true);
            sDisplay = StringFunctions.Replace(sDisplay, "$3", lContactOk, true);
            // Any count other than 1, including 0, gives the plural ending "n". For example, 1
            // becomes "1 Adresse" and 3 becomes "3 Adressen"; the customer text is handled the
            // same way below.
            if (lAddressOk != 1)
                sDisplay = StringFunctions.Replace(sDisplay, "$AX", "n", true);
            else
                sDisplay = StringFunctions.Replace(sDisplay, "$AX", "", true);

            if (lCustomerOk != 1)
                sDisplay = StringFunctions.Replace(sDisplay, "$KX", "n", true);
            else
                sDisplay = StringFunctions.Replace(sDisplay, "$KX", "", true);

            // The caller reads the summary from this client value; it was cleared in
            // bOpenServerProcess.
            ClientValues.gbSetClientValue(oClientInfo, "AddressImportDirectProcessInfo", sDisplay);
            return true;
        }

        /// <summary>
        /// Sets every counter and result value to zero or empty. Without this reset, a second run
        /// in the same client would add to the totals of the first one.
        /// </summary>
        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            ClientValues.gbSetClientValue(oClientInfo, "AddressImportDirect_AddrCountOK", 0);
            ClientValues.gbSetClientValue(oClientInfo, "AddressImportDirect_AddrCountErr", 0);
            ClientValues.gbSetClientValue(oClientInfo, "AddressImportDirect_CustCountOK", 0);
            ClientValues.gbSetClientValue(oClientInfo, "AddressImportDirect_CustCountErr", 0);
            ClientValues.gbSetClientValue(oClientInfo, "AddressImportDirect_ContactCountOK", 0);
            ClientValues.gbSetClientValue(oClientInfo, "AddressImportDirect_ContactCountErr", 0);
            ClientValues.gbSetClientValue(oClientInfo, "AddressImportDirect_LastAddressId", 0);
            ClientValues.gbSetClientValue(oClientInfo, "AddressImportDirect_Duplicates", 0);
            ClientValues.gbSetClientValue(oClientInfo, "AddressImportDirectProcessInfo", String.Empty);
            return true;
        }

        #endregion IServerProcess Member

        /// <summary>
        /// Reads the value, with 0 as the default when it is not set, and writes it back plus one;
        /// it returns the result of the write.
        /// </summary>
        private bool mbIncrementClientValue(ClientInfo oClientInfo, String sValueName)
        {
            return ClientValues.gbSetClientValue(oClientInfo, sValueName, ClientValues.glGetClientValue(oClientInfo, sValueName, 0) + 1);
        }

        /// <summary>
        /// Any nonzero result counts as found, so -1 for an empty first or last name also gives
        /// true.
        /// </summary>
        private bool mbCheckContactExists(ClientInfo oClientInfo, Recordset rs, int lAddressId)
        {
            return mlCheckContactExists(oClientInfo, rs, lAddressId) != 0;
        }

        /// <summary>
        /// Looks for a contact with the same first and last name under this address and returns its
        /// ContactID, or 0 when there is none. It returns -1 when either name on the import row is
        /// empty, because no reliable match is possible.
        /// </summary>
        private int mlCheckContactExists(ClientInfo oClientInfo, Recordset rs, int lAddressId)
        {
            if (rs.get_Fields("FirstName").sValue != string.Empty && rs.get_Fields("LastName").sValue != string.Empty)
            {
                //'Prüfen ob Ansprechpartner vorhanden ist
                string sWhere = "FirstName=" + DataTools.gsStr2Sql(rs.get_Fields("FirstName").sValue);
                sWhere = DataTools.gsClauseAnd(sWhere, "LastName=" + DataTools.gsStr2Sql(rs.get_Fields("LastName").sValue));
                sWhere = DataTools.gsClauseAnd(sWhere, "AddressID=" + lAddressId);
                // The name values go through gsStr2Sql before being added to the clause, and the
                // address ID is added as a number.
                return DataMethods.glGetDBValue(oClientInfo, "ContactID", "tdContacts", sWhere, 0,
                                                PublicEnums.wfEnumDataSources.wfDataSourceData);
            }

            return -1;
        }

        /// <summary>
        /// Returns the CustomerID of a customer already linked to this address, or 0 when there is
        /// none.
        /// </summary>
        private int mlCheckCustomerExists(ClientInfo oClientInfo, int lAddressId)
        {
            //'Prüfen ob Kunde vorhanden ist
            return DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdCustomers", "AddressID=" + lAddressId, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        /// <summary>
        /// Fills ContactName and FormOfAddress from the standard templates of the row's address
        /// title. It replaces the $Contact...$ markers with the row's values and then collapses
        /// double spaces. Fields that already hold a non-empty value are kept through NULLIF and
        /// COALESCE. Errors are caught and return false, and bGetItemList ignores that result.
        /// </summary>
        private bool mbReplacePlaceholders(ClientInfo oClientInfo)
        {
            try
            {
                StringBuilder sbSql = new StringBuilder();
                sbSql.Append("UPDATE tsTempAddressImport SET ContactName=");
                // Rows whose AddrTitle has no entry in tdAddressTitles are dropped by the inner
                // join and stay unchanged. The UPDATE has no user filter, so it applies to every
                // joined row in the table.
                sbSql.Append("COALESCE(NULLIF(ContactName,''),REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(at.StdContactName,'$ContactFirstName$',");
                sbSql.Append("ISNULL(tai.FirstName,'')),'$ContactLastName$',ISNULL(tai.LastName,'')),'$ContactAddrTitle$',ISNULL(tai.AddrTitle,'')),");
                // The double-space replace runs once: an empty marker between two words leaves one
                // space, but three spaces in a row become two.
                sbSql.Append("'$ContactTitle$',ISNULL(ct.ContactTitleDesc,'')),'  ',' ')),FormOfAddress=");
                sbSql.Append("COALESCE(NULLIF(FormOfAddress,''),REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(at.StdFormOfAddress,'$ContactFirstName$',ISNULL(tai.FirstName,'')),");
                sbSql.Append("'$ContactLastName$',ISNULL(tai.LastName,'')),'$ContactAddrTitle$',ISNULL(tai.AddrTitle,'')),'$ContactTitle$',ISNULL(ct.ContactTitleDesc,'')),'  ',' '))");
                // The contact title is left-joined, so a missing title gives NULL, which ISNULL
                // turns into an empty string in the text.
                sbSql.Append("FROM  tsTempAddressImport tai inner join tdAddressTitles at ON tai.AddrTitle=at.TitleID left join tdContactTitles ct on ct.ContactTitleName=tai.AddrTitle");

                DataMethods2.glDBExecute(oClientInfo, sbSql.ToString());
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Gets the next record ID and a new address number, inserts the address from the import
        /// row, then writes the memo text separately. It returns the new ID, or 0 when the insert
        /// does not affect exactly one row, when the memo update fails (the address row is already
        /// inserted at that point), or when an exception is thrown; the exception message is
        /// logged.
        /// </summary>
        private int mlCreateAddress(ClientInfo oClientInfo, Recordset rsImportPosition, string sImportId)
        {
            try
            {
                Int32 lAddressId;
                String sAddressNumber;

                lAddressId = RecordID.glGetNextRecordID(oClientInfo, "tdAddresses");
                sAddressNumber = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Addresses");

                // FromImport receives the import ID from sParams, which ties each created address
                // to this run.
                string sSql = "INSERT tdAddresses(" + "AddressID," + "AddressNumber," +
                                                       "Matchcode," +
                                                       "Name1," +
                                                       "Name2," +
                                                       "Street," +
                                                       "Street2," +
                                                       "Country," +
                                                       "PostalCode," +
                                                       "City," +
                                                       "Language," +
                                                       "AddrTitle," +
                                                       "ContactName," +
                                                       "FormOfAddress," +
                                                       "PhoneNr," +
                                                       "MobilePhone," +
                                                       "FaxNr," +
                                                       "EMail," +
                                                       "Homepage," +
                                                       "IsPrivateAddress," +
                                                       "CreationDate," +
                                                       "CreationUser," +
                                                       "FromImport)" +
                                                   "VALUES(" + lAddressId + "," +
                                                               DataTools.gsStr2Sql(sAddressNumber) + "," +
                                                               DataTools.gsStr2Sql(rsImportPosition.get_Item("Matchcode").sValue) + "," +
                                                               DataTools.gsStr2Sql(rsImportPosition.get_Item("Name1").sValue) + "," +
                                                               DataTools.gsStr2Sql(rsImportPosition.get_Item("Name2").sValue) + "," +
                                                               DataTools.gsStr2Sql(rsImportPosition.get_Item("Street").sValue) + "," +
                                                               DataTools.gsStr2Sql(rsImportPosition.get_Item("Street2").sValue) + "," +
                                                               DataTools.gsStr2Sql(rsImportPosition.get_Item("Country").sValue) + "," +
                                                               DataTools.gsStr2Sql(rsImportPosition.get_Item("PostalCode").sValue) + "," +
                                                               DataTools.gsStr2Sql(rsImportPosition.get_Item("City").sValue) + "," +
                                                               DataTools.gsStr2Sql(rsImportPosition.get_Item("Language").sValue) + "," +
                                                               DataTools.gsStr2Sql(rsImportPosition.get_Item("AddrTitle").sValue) + "," +
                                                               DataTools.gsStr2Sql(rsImportPosition.get_Item("ContactName").sValue) + "," +
                                                               DataTools.gsStr2Sql(rsImportPosition.get_Item("FormOfAddress").sValue) + "," +
                                                               DataTools.gsStr2Sql(rsImportPosition.get_Item("PhoneNr").sValue) + "," +
                                                               DataTools.gsStr2Sql(rsImportPosition.get_Item("MobilePhone").sValue) + "," +
                                                               DataTools.gsStr2Sql(rsImportPosition.get_Item("FaxNr").sValue) + "," +
                                                               DataTools.gsStr2Sql(rsImportPosition.get_Item("EMail").sValue) + "," +
                                                               DataTools.gsStr2Sql(rsImportPosition.get_Item("Homepage").sValue) + "," +
                                                               Extensions.gs2Sql(rsImportPosition.get_Item("IsPrivateAddress").lValue) + "," +
                                                               DataTools.gsDateTime2Sql(DateTime.Now) + "," +
                                                               DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + "," +
                                                               DataTools.gsStr2Sql(sImportId) + ")";

                // Any row count other than 1 is treated as failure.
                if (DataMethods2.glDBExecute(oClientInfo, sSql) != 1)
                    return 0;

                if (!DataMethods2.gbUpdateMemo(oClientInfo, "tdAddresses", "MemoText", rsImportPosition.get_Item("MemoText").sValue, "AddressID=" + lAddressId))
                    return 0;

                return lAddressId;
            }
            catch (Exception exc)
            {
                oClientInfo.LogSysEvent(exc.Message);
                return 0;
            }
        }


        /// <summary>
        /// Creates a customer by copying a template customer. The template is taken from the
        /// country's default customer, then from the country group's default, then from the general
        /// property Template_WebShopCustomer. Key fields are overwritten, non-empty import values
        /// replace template values, and the row is inserted. It returns the new ID, or 0 after
        /// logging the message of any failure.
        /// </summary>
        private int mlCreateCustomerFromTemplate(ClientInfo oClientInfo, int lAddressId, Recordset rsImportPosition)
        {
            Int32 lCustomerId = 0;
            Recordset customerRs = null;
            String sCountryId;

            // An empty country on the import row falls back to "DE" for the template lookup.
            sCountryId = rsImportPosition.get_Item("Country").sValue;
            if (sCountryId == string.Empty)
                sCountryId = "DE";

            try
            {
                //' generische Ermittlung eines passenden Vorlagekunden (Webshop)
                int vCustomerIdTemplate = DataMethods.glGetDBValue(oClientInfo, "DefaultCustomer", "tdCountries", "CountryID=" + DataTools.gsStr2Sql(sCountryId), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (vCustomerIdTemplate == 0)
                {
                    vCustomerIdTemplate = DataMethods.glGetDBValue(oClientInfo, "cg.DefaultCustomer", "tdCountryGroups cg INNER JOIN tdCountries c ON c.CountryGroup=cg.CountryGroupName",
                                                    "c.CountryID=" + DataTools.gsStr2Sql(sCountryId), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                }

                if (vCustomerIdTemplate == 0)
                {
                    vCustomerIdTemplate = GeneralProperties.glGetGeneralProperty(oClientInfo, "Template_WebShopCustomer", 0, 0, 0);
                }

                // With no template at any of the three levels, the exception below leads to a
                // logged failure and a return value of 0.
                if (vCustomerIdTemplate == 0)
                    throw new Exception("Es existiert kein Vorlagekunde!");

                customerRs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCustomers", "CustomerID=" + vCustomerIdTemplate, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (customerRs.EOF)
                    throw new Exception("Der Vorlagekunde konnte nicht ermittelt werden!");

                // The new ID is taken only after a template row has been found, so failed lookups
                // do not use up an ID.
                lCustomerId = RecordID.glGetNextRecordID(oClientInfo, "tdCustomers");

                customerRs.get_Fields("CustomerID").Value = lCustomerId;
                customerRs.get_Fields("AddressID").Value = lAddressId;
                customerRs.get_Fields("CreationDate").Value = DateTime.Now;
                customerRs.get_Fields("CreationUser").Value = oClientInfo.oClientProperties.sCurrentUser;

                // An empty value or the literal "automatische Vergabe" means a number is
                // generated; any other value is taken over as given.
                if (rsImportPosition.get_Item("CustomerNumber").sValue == string.Empty || rsImportPosition.get_Item("CustomerNumber").sValue == "automatische Vergabe")
                    customerRs.get_Fields("CustomerNumber").Value = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Customers");
                else
                    customerRs.get_Fields("CustomerNumber").Value = rsImportPosition.get_Item("CustomerNumber").Value;

                // Each optional field replaces the template value only when the import value is
                // not empty; otherwise the template's value is kept.
                if (rsImportPosition.get_Item("CustomerCurrencyUnit").sValue != string.Empty)
                    customerRs.get_Fields("CurrencyUnit").Value = rsImportPosition.get_Item("CustomerCurrencyUnit").Value;

                if (rsImportPosition.get_Fields("CustomerEUVATNumber").sValue != string.Empty)
                    customerRs.get_Fields("EUVATNumber").Value = rsImportPosition.get_Fields("CustomerEUVATNumber").Value;

                if (rsImportPosition.get_Fields("CustomerPriceType").sValue != string.Empty)
                    customerRs.get_Fields("PriceType").Value = rsImportPosition.get_Fields("CustomerPriceType").Value;

                if (rsImportPosition.get_Fields("CustomerPaymentConditions").sValue != string.Empty)
                    customerRs.get_Fields("PaymentConditions").Value = rsImportPosition.get_Fields("CustomerPaymentConditions").Value;

                if (rsImportPosition.get_Fields("DatevAccount").sValue != string.Empty)
                    customerRs.get_Fields("DatevAccount").Value = rsImportPosition.get_Fields("DatevAccount").Value;

                // The insert is built from the changed template recordset, so every column not set
                // above is copied from the template customer.
                string sSql = DataTools.gsGetInsertStmt(customerRs, "tdCustomers");
                if (DataMethods2.glDBExecute(oClientInfo, sSql) != 1)
                    throw new Exception("Fehler bei der Anlage des Kunden!");

                return lCustomerId;
            }
            catch (Exception exc)
            {
                oClientInfo.LogSysEvent(exc.Message);
                return 0;
            }
            finally
            {
                // finally closes the template recordset on success and on failure alike.
                if (customerRs != null)
                {
                    customerRs.Close();
                    customerRs = null;
                }
            }
        }


        /// <summary>
        /// Inserts a contact for the address. It returns the new ContactID, or 0 when the insert
        /// does not affect exactly one row or an exception is logged.
        /// </summary>
        private int mlCreateContact(ClientInfo oClientInfo, int lAddressID, Recordset rsImportPosition)
            {
            try
            {
                int lContactId;
                int lMainContact = 0;
                lContactId = RecordID.glGetNextRecordID(oClientInfo, "tdContacts");

                String sContactNumber;
                sContactNumber = msCreateNewContactNumber(oClientInfo, lAddressID, ref lMainContact);

                string sSql;
                Dictionary<string, object> dicCont = new Dictionary<string, object>();
                // These are the target columns in tdContacts. Each column that also exists in the
                // import row takes its value from there; the others get an empty string.
                String[] aCont = { "ContactID",
                                   "AddressID",
                                   "ContactNumber",
                                   "Matchcode",
                                   "FirstName",
                                   "LastName",
                                   "Language",
                                   "AddrTitle",
                                   "ContactName",
                                   "FormOfAddress",
                                   "PhoneNr",
                                   "MobilePhone",
                                   "FaxNr",
                                   "EMail",
                                   "Homepage",
                                   "MainContact",
                                   "Street",
                                   "Country",
                                   "PostalCode",
                                   "City",
                                   "CompanyStreet",
                                   "CompanyCountry",
                                   "CompanyPostalCode",
                                   "CompanyCity",
                                   "CreationDate",
                                   "CreationUser" };

                for (int i = 0; i < aCont.Length; i++)
                {
                    dicCont.Add(aCont[i], string.Empty);
                }

                // Looping over a copy of the keys lets the loop set values without enumerating the
                // dictionary it changes.
                foreach (string key in dicCont.Keys.ToArray())
                {
                    bool bExists = rsImportPosition.Fields.get_bItemExists(key);
                    if (bExists)
                        dicCont[key] = DataTools.gsStr2Sql(rsImportPosition.get_Item(key).sValue);
                    else
                        dicCont[key] = DataTools.gsStr2Sql(string.Empty);
                }

                // The two IDs are stored as raw numbers, unlike the other values, which go through
                // gsStr2Sql.
                dicCont["ContactID"] = lContactId;
                dicCont["AddressID"] = lAddressID;
                dicCont["ContactNumber"] = DataTools.gsStr2Sql(sContactNumber);
                // The Matchcode is built as "LastName, FirstName" and cut to 50 characters.
                dicCont["Matchcode"] = DataTools.gsStr2Sql(StringFunctions.Left((rsImportPosition.get_Item("LastName").sValue + ", " + rsImportPosition.get_Item("FirstName").sValue), 50));
                // MainContact is written as the text "-1" for the first contact of an address and
                // "0" for later ones.
                dicCont["MainContact"] = DataTools.gsStr2Sql(System.Convert.ToString(lMainContact));
                dicCont["CreationDate"] = DataTools.gsDateTime2Sql(DateTime.Now);
                dicCont["CreationUser"] = DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);

                // The dictionary's Keys and Values are listed in matching order, so each column
                // lines up with its value.
                sSql = string.Format("INSERT tdContacts({0}) VALUES({1})", String.Join(",", dicCont.Keys.ToArray()), String.Join(",", dicCont.Values.ToArray()));

                if (DataMethods2.glDBExecute(oClientInfo, sSql) != 1)
                    return 0;

                return lContactId;
            }
            catch (Exception exc)
            {
                oClientInfo.LogSysEvent(exc.Message);
                return 0;
            }
        }


        /// <summary>
        /// Builds the next contact number as the address number, a dot and a sequence number. It
        /// also sets lMainContact: -1 for the first contact of the address, 0 otherwise.
        /// </summary>
        private string msCreateNewContactNumber(ClientInfo oClientInfo, int lAddressID, ref int lMainContact)
        {
            Recordset rsCheck;
            string sAddressNumber;
            int lMax = 0;

            //' Adressnummer auslesen
            sAddressNumber = DataMethods.gsGetDBValue(oClientInfo, "AddressNumber", "tdAddresses", "AddressID=" + lAddressID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            //' alle Kontakte unter der AdressNr ermitteln
            rsCheck = DataMethods.grsGetDBRecordset(oClientInfo, "ContactNumber", "tdContacts", "AddressID=" + lAddressID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            //' Ersten Kontakt anlegen?
            if (rsCheck.EOF)
            {
                // When the address has no contacts yet, this contact becomes the main contact and
                // gets the suffix ".1".
                lMainContact = -1;
                return sAddressNumber + ".1";
            }

            //' alle Kontakte abarbeiten
            while (!rsCheck.EOF)
            {
                // The "addressnumber." text is removed from the contact number and the rest is
                // read as an integer. For example, with address number A100 and the contacts
                // A100.1 and A100.3, lMax becomes 3.
                int contactCnt = DataTypeFunctions.glCInt(StringFunctions.Replace(rsCheck.get_Item("ContactNumber").sValue, sAddressNumber + ".", "", true));
                if (contactCnt > lMax)
                    lMax = contactCnt;

                rsCheck.MoveNext();
            }

            lMainContact = 0;
            // Continuing that example, the result is "A100.4". A gap in the sequence is not
            // filled.
            return sAddressNumber + "." + (lMax + 1);
        }

    }
}
