/*
 * Imports Exchange contact changes into the local address and contact tables. gSyncRemoteItems
 * pages through the changes in the Contacts folder, at most ten per call, resuming from a sync
 * state stored per connection in TdExchangeConnections. It passes each change to
 * gsSaveRemoteAddressToLocal2 or gbDeleteRemoteAddressInLocal. Saving classifies each contact as a
 * private address, a company address, or a company address with a contact under it. It then fills
 * a DynamicObject through the matching mFill method and writes it to tdAddresses and tdContacts,
 * recording the Exchange item link and a change log entry. Errors gathered in oClientInfo.oErrors
 * during a batch keep the stored sync state from advancing, so that batch is fetched again on the
 * next run.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Base.Updates;
using dorrador.BusinessTasks.Base.Updates.General;
using Microsoft.Exchange.WebServices.Data;


namespace dorrador.BusinessTasks.Base.ExchangeConnector
{
    /// <summary>
    /// All members are static; the only shared state is the database reached through ClientInfo and
    /// the per-connection rows in TdExchangeConnections.
    /// </summary>
    public class FromRemoteAddressMethods
    {
        /// <summary>
        /// Set once per contact in the second gsSaveRemoteAddressToLocal2 overload, and used there
        /// to choose the fill method and which record gets the Exchange link.
        /// </summary>
        private enum wfEnumContactType
        {
            /// <summary>
            /// Chosen when no contact is linked and CompanyName is empty; the whole contact becomes
            /// one address record.
            /// </summary>
            PrivateAddress,
            /// <summary>
            /// Chosen when CompanyName is set but DisplayName is empty or equal to it, e.g. both
            /// "Acme"; only an address record is written.
            /// </summary>
            CompanyAddress,
            /// <summary>
            /// Chosen when a contact is already linked, or when DisplayName differs from
            /// CompanyName; an address plus a contact under it is written, and the Exchange link
            /// goes on the contact.
            /// </summary>
            CompanyAddressWithContact,
        }

        /// <summary>
        /// Runs one full sync pass for a connection. Any exception ends the pass, and it is logged
        /// only when bLogInfo is true; nothing is rethrown. The sync state is re-read from the
        /// database before each batch, because it is saved there after every batch that finished
        /// without errors.
        /// </summary>
        public static void gSyncRemoteItems(ClientInfo oClientInfo, int lConnectionID, string sConnectionOwner, string sCompanyAddrTitle, ExchangeService oExchangeService, bool bLogInfo, ExchangeVersion oEWSVersion)
        {
            bool bMoreChangesAvailable = false;
            try
            {



                // An empty or missing stored state means this connection has never synced.
                string syncState = null;

                syncState = DataMethods.gsGetDBValue(oClientInfo, "SyncState", "TdExchangeConnections", "ExchangeConnectionID=" + lConnectionID, "");

                if (syncState.bIsNullOrEmpty())
                {
                    // When earlier items should not be imported, the loop below pages through the
                    // whole folder, handling none of the items, only to reach the current sync
                    // state. Only changes made after this first run are then imported. With
                    // TransferPreviousItems true, the empty state is kept and the main loop
                    // imports every existing contact.
                    bool bTransferPreviousItems = DataMethods.gbGetDBValue(oClientInfo, "TransferPreviousItems", "TdExchangeConnections", "ExchangeConnectionID=" + lConnectionID, false);
                    if (bTransferPreviousItems == false)
                    {

                        do
                        {

                            // Only ids are requested here because the items are discarded; each
                            // call returns at most 10 changes together with the state to resume
                            // from.
                            ChangeCollection<ItemChange> oAllChanges = oExchangeService.SyncFolderItems(WellKnownFolderName.Contacts, PropertySet.IdOnly, null, 10, SyncFolderItemsScope.NormalItems, syncState);
                            syncState = oAllChanges.SyncState;
                            bMoreChangesAvailable = oAllChanges.MoreChangesAvailable;
                        } while (bMoreChangesAvailable);

                        // Stores the fast-forwarded state so the main loop below starts from it.
                        DataMethods2.glDBUpdate(oClientInfo, "TdExchangeConnections", "SyncState=" + syncState.gsStr2Sql(), "ExchangeConnectionID=" + lConnectionID);
                    }
                }

                // Reset because the fast-forward loop leaves it false only when it ran; the main
                // loop sets it from each batch.
                bMoreChangesAvailable = false;
                do
                {
                    // Reads the state saved by the previous batch, or by the fast-forward above,
                    // so each iteration resumes exactly where the last successful one ended.
                    syncState = DataMethods.gsGetDBValue(oClientInfo, "SyncState", "TdExchangeConnections", "ExchangeConnectionID=" + lConnectionID, "");

                    ChangeCollection<ItemChange> oChanges = oExchangeService.SyncFolderItems(WellKnownFolderName.Contacts, PropertySet.IdOnly, null, 10, SyncFolderItemsScope.NormalItems, syncState);
                    if (oChanges.Count > 0)
                    {
                        List<Item> oNewItems = new List<Item>();
                        // Ids of deletions to skip: those with a matching row in
                        // TdExchangePendingDeletes for this connection and the entity 'Address'.
                        HashSet<string> oDeletedItems = new HashSet<string>();

                        foreach (ItemChange oChange in oChanges)
                        {
                            if (oChange.ChangeType == ChangeType.Delete)
                            {
                                // The item id comparison uses a case-sensitive collation because
                                // Exchange ids differ only by letter case in some cases.
                                if (DataMethods.gbDBExists(oClientInfo, "PendingDeleteItemID", "TdExchangePendingDeletes", "DeletedExchangeItemID=" + oChange.ItemId.UniqueId.gsStr2Sql() + "  COLLATE Latin1_General_CS_AS  AND Entity='Address' AND ExchangeConnectionID=" + lConnectionID))
                                    oDeletedItems.Add(oChange.ItemId.UniqueId);

                                continue;
                            }

                            // Any other kinds of change are new or updated items.
                            if (oChange.Item != null)
                            {
                                oNewItems.Add(oChange.Item);
                            }
                        }

                        // The sync call above only returned ids, so the contact's properties the
                        // save reads are loaded here, Birthday explicitly.
                        PropertySet oPropertySetNew = new PropertySet(BasePropertySet.FirstClassProperties, ContactSchema.Birthday);

                        // ItemSchema.TextBody belongs to the Exchange 2013 schema, so it is added
                        // only when the service version is not one of the listed 2007 and 2010
                        // versions.
                        if (oEWSVersion == ExchangeVersion.Exchange2007_SP1 || oEWSVersion == ExchangeVersion.Exchange2010 || oEWSVersion == ExchangeVersion.Exchange2010_SP1 || oEWSVersion == ExchangeVersion.Exchange2010_SP2)
                        {
                            // nothing 
                        }
                        else
                        {
                            oPropertySetNew.Add(ItemSchema.TextBody);
                        }

                        // Specify shape and properties.
                        if (oNewItems.Count > 0) oExchangeService.LoadPropertiesForItems(oNewItems, oPropertySetNew);


                        // change processing.
                        foreach (ItemChange oChange in oChanges)
                        {
                            // Skips every change whose id is in the pending-delete set, so those
                            // deletions are not applied to local records.
                            if (oDeletedItems.Contains(oChange.ItemId.UniqueId)) continue;

                            // Deletions carry no item, so only the id is passed on.
                            if (oChange.ChangeType == ChangeType.Delete)
                            {
                                gbDeleteRemoteAddressInLocal(oClientInfo, lConnectionID, oChange.ItemId.UniqueId, sConnectionOwner);
                            }

                            else if (oChange.Item != null)
                            {
                                // The item already holds the properties loaded above; the save
                                // method looks up the linked local address and contact itself.
                                gsSaveRemoteAddressToLocal2(oClientInfo, lConnectionID, (Contact)oChange.Item, sConnectionOwner, sCompanyAddrTitle);
                            }
                        }
                    }


                    // The save method reports failures through oClientInfo.oErrors rather than by
                    // throwing. Any error text therefore leaves the stored state unchanged, and
                    // the loop stops, so the same batch is fetched again next time.
                    if (oClientInfo.oErrors.sErrText().Length == 0)
                        DataMethods2.glDBUpdate(oClientInfo, "TdExchangeConnections", "SyncState=" + oChanges.SyncState.gsStr2Sql(), "ExchangeConnectionID=" + lConnectionID); // nur wenn synchr.fehlerfrei durchgeführt
                    else
                    {
                        // Breaking here also stops further batches in this pass, even if Exchange
                        // reports more changes.
                        oClientInfo.LogSysEvent("SyncRemoteItems: " + oClientInfo.oErrors.sErrText());
                        break;
                    }

                    // Taken from the batch just processed; when true, the loop fetches the next
                    // batch with the state saved above.
                    bMoreChangesAvailable = oChanges.MoreChangesAvailable;

                } while (bMoreChangesAvailable);


            }
            catch (Exception ex)
            {
                // The message combines the connection id, the exception message and the stack
                // trace.
                if (bLogInfo) oClientInfo.LogSysEvent("gSyncRemoteItems Conn:" + lConnectionID + " Address:" + ex.Message + " StackTrace:" + ex.StackTrace );
            }
        }

        /// <summary>
        /// Finds the local records already linked to this Exchange item and delegates to the
        /// overload that does the save. It returns "AddressID;ContactID", e.g. "42;0" for an
        /// address without a contact, or "0;0" when nothing was linked and the save failed before
        /// creating an address.
        /// </summary>
        public static string gsSaveRemoteAddressToLocal2(ClientInfo oClientInfo, int lConnectionID, Contact oExchangeContact, string sConnectionOwner, string sCompanyAddrTitle2)
        {
            int lAddressID = 0;
            int lContactID = 0;

            // Matches either an address link on a row with ContactID=0 or a contact link, both
            // restricted to this connection. The ordering "ContactID DESC,AddressID DESC" puts a
            // row with a linked contact first when both match.
            Recordset oRs = DataMethods.grsGetDBRecordset(oClientInfo, "AddressID,Contactid", "VwExchangeAddresses ea " + StringFunctions.vbCrLf() +
                                                                                                "LEFT JOIN TdExchangeRecordItems eriAddress ON ea.AddressID=eriAddress.RecordID AND eriAddress.EntityID=1000  AND eriAddress.ExchangeConnectionID IN (" + lConnectionID + ") " + StringFunctions.vbCrLf() +
                                                                                                "LEFT JOIN TdExchangeRecordItems eriContact ON ea.ContactID=eriContact.RecordID AND eriContact.EntityID=1050  AND eriContact.ExchangeConnectionID IN (" + lConnectionID + ")" + StringFunctions.vbCrLf(),
                                                                                                "(eriAddress.ExchangeItemID=" + oExchangeContact.Id.UniqueId.gsStr2Sql() + "  COLLATE Latin1_General_CS_AS  AND ContactID=0) OR eriContact.ExchangeItemID=" + oExchangeContact.Id.UniqueId.gsStr2Sql() + "  COLLATE Latin1_General_CS_AS ", "", "ContactID DESC,AddressID DESC");

            // With no matching row, both ids stay 0 and the overload creates new records.
            if (!oRs.EOF)
            {
                lAddressID = oRs.get_Item("AddressID").lValue;
                lContactID = oRs.get_Item("ContactID").lValue;
            }
            // Passes on the ids found, which are 0 when no link exists.
            return gsSaveRemoteAddressToLocal2(oClientInfo, lConnectionID, lAddressID, lContactID, oExchangeContact, sConnectionOwner, sCompanyAddrTitle2);
        }


        /// <summary>
        /// Creates or updates the address and, where classified so, the contact for one Exchange
        /// contact. Local records changed at or after the Exchange LastModifiedTime are left
        /// untouched. Failures are caught, added to oClientInfo.oErrors and logged, and the ids
        /// reached so far are still returned in the form "AddressID;ContactID".
        /// </summary>
        public static string gsSaveRemoteAddressToLocal2(ClientInfo oClientInfo, int lConnectionID, int lAddressID, int lContactID, Contact oExchangeContact, string sConnectionOwner, string sCompanyAddrTitle)
        {

            try
            {

                // The default only holds until the classification below, which sets one of the
                // three values on every path.
                FromRemoteAddressMethods.wfEnumContactType eContactType = FromRemoteAddressMethods.wfEnumContactType.PrivateAddress;
                DateTime dtNewSyncDate = DateTime.Now;
                DynamicObject oDyn = new DynamicObject();

                // Normalised so that the Length checks below cannot throw on a contact without a
                // company.
                if (oExchangeContact.CompanyName == null) oExchangeContact.CompanyName = "";


                // An existing linked contact keeps the contact form regardless of the current
                // company and display names.
                if (lContactID > 0)
                    eContactType = wfEnumContactType.CompanyAddressWithContact;
                else
                {
                    // Example: CompanyName "Acme" and DisplayName "Jane Roe" gives
                    // CompanyAddressWithContact; DisplayName "Acme" or empty gives CompanyAddress;
                    // an empty CompanyName gives PrivateAddress.
                    if (oExchangeContact.CompanyName.Length > 0)
                        if (oExchangeContact.DisplayName != null && oExchangeContact.DisplayName.Length > 0 && oExchangeContact.DisplayName != oExchangeContact.CompanyName)
                        {
                            // An address previously linked on its own loses its Exchange link
                            // here, because from now on this item is tracked through the contact
                            // created under that address.
                            eContactType = wfEnumContactType.CompanyAddressWithContact;

                            // export the addresse to contact every time
                            if (lAddressID > 0)
                                DataMethods2.glDBUpdate(oClientInfo, "TdExchangeRecordItems", "ExchangeItemID=NULL,LastSyncDate=NULL", "ExchangeConnectionID=" + lConnectionID + " AND EntityID=1000 and RecordID=" + lAddressID);
                        }
                        else
                            eContactType = wfEnumContactType.CompanyAddress;
                    else
                        eContactType = wfEnumContactType.PrivateAddress;
                }

                bool bNewAddress = false;
                bool bUseExistingAddress = false;


                // Before creating a company, an active address whose Name1 equals the company name
                // is reused, so several Exchange contacts of one company end up under one address.
                if (eContactType == wfEnumContactType.CompanyAddressWithContact)
                {
                    if (lAddressID == 0 && oExchangeContact.CompanyName.Length > 0)
                        lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdAddresses", "inactive=0 AND Name1=" + oExchangeContact.CompanyName.gsStr2Sql());

                    // When true, the fill method below does not append the city to the matchcode.
                    // Because this flag is set whenever an address id is known, that suffix is
                    // only added for newly created addresses.
                    if (lAddressID > 0) bUseExistingAddress = true;
                }

                // Reached when no linked or matching address exists, for any of the three types.
                if (lAddressID == 0)
                {
                    bNewAddress = true;

                    int lTemplateAddressID = GeneralProperties.glGetGeneralProperty(oClientInfo, "ExchangeTemplateIDNewAddress", 0, 0, 0);
                    // Copies the configured template address (or an empty row when the template id
                    // is 0 or missing) inside its own transaction. The copy's creation fields are
                    // then overwritten through oDyn below.
                    lAddressID = FromRemoteAddressMethods.glCopyAddress(oClientInfo, lTemplateAddressID);

                    // The number is set only for new addresses. Existing addresses keep their
                    // number because AddressNumber is excluded when building the update further
                    // down.
                    oDyn.set_Prop("AddressNumber", BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Addresses"));
                    oDyn.set_Prop("ImportedFromExchangeConnectionID", lConnectionID);
                    oDyn.set_Prop("CreationDate", oExchangeContact.DateTimeCreated);
                    oDyn.set_Prop("CreationUser", sConnectionOwner);
                }



                // Conflict rule for existing records: the local side wins when its ChangeDate (or
                // CreationDate if never changed) is at or after the Exchange modification time.
                // Returning early here also skips any contact creation.
                if (bNewAddress == false)
                {
                    // bereits überschrieben wurde
                    if (lContactID > 0)
                    {
                        // An empty result falls back to new DateTime(), the minimum date, which
                        // never blocks the update.
                        DateTime dtChangeDateDorrador = DataMethods.gdtGetDBValue(oClientInfo, "isNull(ChangeDate,CreationDate)", "tdContacts", "ContactID=" + lContactID, new DateTime());
                        // Because saves below store the Exchange LastModifiedTime as ChangeDate,
                        // an unchanged item synced again compares equal here and is skipped.
                        if (dtChangeDateDorrador >= oExchangeContact.LastModifiedTime) return lAddressID + ";" + lContactID; ;
                    }

                    if (lAddressID > 0)
                    {
                        // Also checked when a contact exists, so a newer local edit of the company
                        // address blocks the update of its contact as well.
                        DateTime dtChangeDateDorrador = DataMethods.gdtGetDBValue(oClientInfo, "isNull(ChangeDate,CreationDate)", "tdAddresses", "AddressID=" + lAddressID, new DateTime());
                        if (dtChangeDateDorrador >= oExchangeContact.LastModifiedTime) return lAddressID + ";" + lContactID;
                    }
                }

                // Exactly one of the three fill methods runs, matching the classification made
                // above.
                if (eContactType == wfEnumContactType.PrivateAddress) FromRemoteAddressMethods.mFillAddressOnPrivateAddresses(oClientInfo, oExchangeContact, oDyn);
                if (eContactType == wfEnumContactType.CompanyAddress) FromRemoteAddressMethods.mFillAddressOnCompanyAddress(oClientInfo, oExchangeContact, oDyn, sCompanyAddrTitle);
                if (eContactType == wfEnumContactType.CompanyAddressWithContact) FromRemoteAddressMethods.mFillAddressOnAddressWithContact(oClientInfo, oExchangeContact, oDyn, bUseExistingAddress, sCompanyAddrTitle);

                // Kurzbezeichnung muss necessär gefüllt sein. Wenn nichts eingetragen war, muss auch nichts genommen werden
                if (oDyn.get_sProp("Matchcode", "").bIsNullOrEmpty()) oDyn.set_Prop("Matchcode", "Kurzbezeichnung ist nicht verfügbar");


                // Snapshot of the row before the update; it also serves as the before-image for
                // the change log.
                Recordset oRsAddress = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAddresses", "AddressID=" + lAddressID);

                string sUpdateExpr = "";
                // A new address may write its AddressNumber from oDyn; only AddressID is excluded.
                // For an existing address, both AddressID and AddressNumber are excluded.
                if (bNewAddress)
                    DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oDyn, oRsAddress, "AddressID", ref sUpdateExpr);
                else
                    DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oDyn, oRsAddress, "AddressID,AddressNumber", ref sUpdateExpr);

                // Rewinds the before-image recordset before it is passed to the change log.
                oRsAddress.MoveFirst();

                // An empty expression means nothing needs writing, so the link, favourite flag and
                // change log steps below are skipped as well.
                if (sUpdateExpr.bIsNotNullOrEmpty())
                {
                    if (!bNewAddress)
                    {
                        // Stores the Exchange modification time as ChangeDate so that the conflict
                        // check above treats this version as already imported.
                        sUpdateExpr = sUpdateExpr + ",ChangeDate=" + oExchangeContact.LastModifiedTime.gsDateTime2Sql() + ",ChangeUser=" + sConnectionOwner.gsStr2Sql();
                    }

                    DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", sUpdateExpr, "AddressID=" + lAddressID);

                    // For the contact form, the Exchange link is written on the contact record
                    // further down instead of on the address.
                    if (eContactType == wfEnumContactType.PrivateAddress || eContactType == wfEnumContactType.CompanyAddress)
                        ExchangeMethods.gUpdateExchangeItem(oClientInfo, lConnectionID, wfEnumEntities.Addresses, lAddressID, oExchangeContact.Id.UniqueId, dtNewSyncDate);

                    // Applied on every address write; it only changes the flag when the
                    // connection's mode is "Favorites".
                    gSetAddressAsFavorite(oClientInfo, lConnectionID, lAddressID);

                    Recordset oRsAfter = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAddresses", "AddressID=" + lAddressID);
                    if (!oRsAfter.EOF)
                    {
                        // RowVersion is removed from both snapshots because it changes on every
                        // write and is not part of the compared address data.
                        oRsAfter.Fields.Remove("RowVersion");
                        oRsAddress.Fields.Remove("RowVersion");
                        ChangeLogMethods.gbWriteChangeLogChange(oClientInfo, "Addresses", lAddressID.ToString(), "", oRsAddress, oRsAfter);



                        // Change log rows for this address written in the last 30 seconds under
                        // the user name 'Shop' are looked up, and the newest one gets the
                        // connection owner as its user name.
                        int lLogID = DataMethods.glGetDBValue(oClientInfo, "MAX(LogID)", "tsChangeLog", "EntityID=" + 1000 + " AND RecordID=" + lAddressID + " AND ChangeDate>=DATEADD(s,-30,getdate()) AND UserName='Shop'");

                        if (lLogID > 0)
                            DataMethods2.glDBUpdate(oClientInfo, "tsChangeLog", "UserName=" + sConnectionOwner.gsStr2Sql(), "LogID=" + lLogID);
                    }


                }

                // The contact can only be built now, because a new contact needs the address id
                // that was created above.
                if (eContactType == wfEnumContactType.CompanyAddressWithContact)
                {
                    // Dynobjekt für Contact jetzt erst füllen, da AddressID am Anfang noch nicht bekannt war

                    DynamicObject oDynContact = new DynamicObject();
                    // Fills only contact-level data; the address fields were filled separately
                    // above.
                    FromRemoteAddressMethods.mFillContactOnAddressWithContact(oClientInfo, oExchangeContact, oDynContact);


                    // Kurzbezeichnung muss mecessär gefüllt sein. Wenn nichts einaetragen war, muss auch nichts genommen werden
                    if (oDynContact.get_sProp("Matchcode", "").bIsNullOrEmpty()) oDynContact.set_Prop("Matchcode", "Kurzbezeichnung ist nicht verfügbar");


                    // An existing contact is updated in place; otherwise a new contact is inserted
                    // under lAddressID.
                    if (lContactID > 0)
                    {
                        sUpdateExpr = "";
                        Recordset oRsContact = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdContacts", "ContactID=" + lContactID);
                        // ContactNumber is excluded so an existing contact keeps its number.
                        DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oDynContact, oRsContact, "ContactID,ContactNumber", ref sUpdateExpr);
                        oRsContact.MoveFirst();

                        if (sUpdateExpr.bIsNotNullOrEmpty())
                        {
                            // Same ChangeDate rule as for the address, so a repeat sync of this
                            // version is skipped by the conflict check.
                            sUpdateExpr = sUpdateExpr + ",ChangeDate=" + oExchangeContact.LastModifiedTime.gsDateTime2Sql() + ",ChangeUser=" + sConnectionOwner.gsStr2Sql();

                            DataMethods2.glDBUpdate(oClientInfo, "tdContacts", sUpdateExpr, "ContactID=" + lContactID);

                            // Moves or refreshes the Exchange link onto the contact, the record
                            // that gbDeleteRemoteAddressInLocal and the lookup overload search
                            // first.
                            ExchangeMethods.gUpdateExchangeItem(oClientInfo, lConnectionID, wfEnumEntities.Contacts, lContactID, oExchangeContact.Id.UniqueId, dtNewSyncDate);
                        }

                        // Runs even when nothing was updated; oRsContact serves as the
                        // before-image and this fresh read as the after-image.
                        Recordset oRsCheck = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdContacts", "ContactID=" + lContactID);
                        if (!oRsCheck.EOF){
                            ChangeLogMethods.gbWriteChangeLogChange(oClientInfo, "Contacts", lContactID.ToString(), "", oRsContact, oRsCheck);

                            // Same re-attribution of recent 'Shop' change log rows as for
                            // addresses, here for the contact record.
                            int lLogID = DataMethods.glGetDBValue(oClientInfo, "MAX(LogID)", "tsChangeLog", "EntityID=" + 1050 + " AND RecordID=" + lContactID + " AND ChangeDate>=DATEADD(s,-30,getdate()) AND UserName='Shop'");

                            if (lLogID > 0)
                                DataMethods2.glDBUpdate(oClientInfo, "tsChangeLog", "UserName=" + sConnectionOwner.gsStr2Sql(), "LogID=" + lLogID);
                        }
                    }
                    else
                    {
                        // Ties the new contact to its address; this is why contact filling waits
                        // until lAddressID is known.
                        oDynContact.set_Prop("AddressID", lAddressID);

                        string sAddressNumber = DataMethods.gsGetDBValue(oClientInfo, "AddressNumber", "tdAddresses", "AddressID=" + lAddressID);
                        // Counts all contacts of the address, active or not. Example: address
                        // number "1234" with 2 contacts gives contact number "1234.3".
                        int lContactNumber = DataMethods.glGetDBCount(oClientInfo, "tdContacts", "AddressID=" + lAddressID, "ContactID");
                        lContactNumber++;

                        oDynContact.set_Prop("ContactNumber", (sAddressNumber + "." + lContactNumber));
                        oDynContact.set_Prop("CreationDate", oExchangeContact.DateTimeCreated);
                        oDynContact.set_Prop("CreationUser", sConnectionOwner);

                        string sFieldNames = "";
                        string sFieldContent = "";

                        // The "1=2" filter returns no rows; only the table's columns are needed to
                        // build the insert expression.
                        Recordset oRsContact = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdContacts", "1=2");

                        // The id is reserved before the insert so it can be put into the insert
                        // values and then used for the link and the change log.
                        lContactID = RecordID.glGetNextRecordID(oClientInfo, "tdContacts");
                        oDynContact.set_Prop("ContactID", lContactID);

                        // Produces matching column and value lists from oDynContact, checked
                        // against the empty recordset's columns.
                        DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oDynContact, oRsContact, "", ref sFieldNames, ref sFieldContent);
                        oRsContact.Close();

                        if (sFieldNames.bIsNotNullOrEmpty())
                        {
                            // Nothing is inserted when the field list comes back empty, and the
                            // link and change log steps are then skipped too.
                            string sStr = "INSERT INTO tdContacts(" + (sFieldNames + ")VALUES (" + sFieldContent) + ")";
                            DataMethods2.glDBExecute(oClientInfo, sStr);
                            ExchangeMethods.gUpdateExchangeItem(oClientInfo, lConnectionID, wfEnumEntities.Contacts, lContactID, oExchangeContact.Id.UniqueId, dtNewSyncDate);

                            // Reads contacts by address rather than by the new contact id, and
                            // logs the first row found as the new record.
                            Recordset oRsCheck = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdContacts", "AddressID=" + lAddressID);
                            if (!oRsCheck.EOF){
                                ChangeLogMethods.gbWriteChangeLogNew(oClientInfo, "Contacts", lContactID.ToString(), "", oRsCheck);

                                // All change log rows for the new contact id get the connection
                                // owner as their user name.
                                DataMethods2.glDBUpdate(oClientInfo, "tsChangeLog", "UserName=" + sConnectionOwner.gsStr2Sql(), "EntityID=" + 1050 + " AND RecordID=" + lContactID);
                            }
                        }
                    }
                }

                // The ids are returned as "AddressID;ContactID", e.g. "42;7".
                return lAddressID + ";" + lContactID;

            }
            catch (Exception ex)
            {
                // Adding to oErrors is what stops gSyncRemoteItems from saving the sync state for
                // this batch.
                oClientInfo.oErrors.bAdd("Exchange Save Address: " + ex.Message);
                oClientInfo.LogSysEvent("Exchange Save Address: " + ex.Message);
            }
            // Reached only after an exception. New ids are included if they were assigned before
            // the failure.
            return lAddressID + ";" + lContactID;
        }



        /// <summary>
        /// Maps a contact without a company into one address: the person's name, home phone and
        /// home address come first, and the business phone becomes the second number.
        /// </summary>
        private static void mFillAddressOnPrivateAddresses(ClientInfo oClientInfo, Contact oExchangeContact, DynamicObject oDyn)
        {
            // Subject wins over DisplayName for the matchcode; either may be null, which leaves
            // the placeholder rule in the caller to apply.
            if (oExchangeContact.Subject != null) oDyn.set_Prop("Matchcode", oExchangeContact.Subject);
            else oDyn.set_Prop("Matchcode", oExchangeContact.DisplayName);

            // Without CompleteName, neither AddrTitle nor Name1 is set, so an existing address
            // keeps those values.
            if (oExchangeContact.CompleteName != null)
            {
                oDyn.set_Prop("AddrTitle", oExchangeContact.CompleteName.Title);

                if (oExchangeContact.CompleteName.GivenName != null)
                {
                    if (oExchangeContact.CompleteName.Surname != null)
                        oDyn.set_Prop("Name1", (oExchangeContact.CompleteName.GivenName + " " + oExchangeContact.CompleteName.Surname).Trim());
                    else
                        oDyn.set_Prop("Name1", oExchangeContact.CompleteName.GivenName);
                }
                else if (oExchangeContact.CompleteName.FullName != null)
                {
                    oDyn.set_Prop("Name1", oExchangeContact.CompleteName.FullName);
                }
            }

            // Both lookups return a short code from the lookup tables and create a new entry when
            // the text is unknown.
            oDyn.set_Prop("Department", gsGetDepartmentName(oClientInfo, oExchangeContact.Department));
            oDyn.set_Prop("Position", gsGetPositionName(oClientInfo, oExchangeContact.JobTitle));

            // Missing numbers become empty strings, so numbers removed in Exchange are also
            // cleared locally.
            oDyn.set_Prop("PhoneNr", sGetPhoneNumber(oExchangeContact, PhoneNumberKey.HomePhone));
            oDyn.set_Prop("PhoneNr2", sGetPhoneNumber(oExchangeContact, PhoneNumberKey.BusinessPhone));
            oDyn.set_Prop("FaxNr", sGetPhoneNumber(oExchangeContact, PhoneNumberKey.HomeFax));
            oDyn.set_Prop("MobilePhone", sGetPhoneNumber(oExchangeContact, PhoneNumberKey.MobilePhone));
            oDyn.set_Prop("Email", sGetEMail(oExchangeContact, EmailAddressKey.EmailAddress1)); // Business
            oDyn.set_Prop("Homepage", oExchangeContact.BusinessHomePage);



            try
            {
                // If reading the body fails, MemoText is not set and an existing memo stays as it
                // is; the error is only logged.
                oDyn.set_Prop("MemoText", ExchangeMethods.msGetBodyText(oExchangeContact));
            }
            catch (Exception ex) {oClientInfo.LogSysEvent("Exchange MemoText 1 " + ex.Message + " " + ex.StackTrace); } // ignore memos with corrupt rtf

            // Without a home address, the address fields are set to empty so that a removed
            // address is cleared locally.
            if (oExchangeContact.PhysicalAddresses.Contains(PhysicalAddressKey.Home))
            {
                Microsoft.Exchange.WebServices.Data.PhysicalAddressEntry oAdresse = oExchangeContact.PhysicalAddresses[PhysicalAddressKey.Home];
                oDyn.set_Prop("Street", oAdresse.Street);
                oDyn.set_Prop("City", oAdresse.City);
                oDyn.set_Prop("PostalCode", oAdresse.PostalCode);
                oDyn.set_Prop("Country", sGetCountryID(oClientInfo, oAdresse.CountryOrRegion));
            }
            else
            {
                // Country is cleared here, whereas a present address with an unknown country falls
                // back to "CH" in sGetCountryID.
                oDyn.set_Prop("Street", "");
                oDyn.set_Prop("City", "");
                oDyn.set_Prop("PostalCode", "");
                oDyn.set_Prop("Country", "");
            }

            // The city is appended only when both parts are non-empty, e.g. "Jane Roe" and
            // "Springfield" give "Jane Roe, Springfield".
            if (oDyn.get_sProp("Matchcode", "").Length > 0 && oDyn.get_sProp("City", "").Length > 0)
                oDyn.set_Prop("Matchcode", oDyn.get_sProp("Matchcode", "") + ", " + oDyn.get_sProp("City", ""));
        }

        /// <summary>
        /// Maps a company-only contact: the title comes from the caller, names from CompanyName,
        /// and numbers and the address from the business entries.
        /// </summary>
        private static void mFillAddressOnCompanyAddress(ClientInfo oClientInfo, Contact oExchangeContact, DynamicObject oDyn, string sCompanyAddrTitle)
        {
            // sCompanyAddrTitle is passed in by the sync caller.
            oDyn.set_Prop("AddrTitle", sCompanyAddrTitle);

            if (oExchangeContact.CompanyName.Length > 0)
            {
                oDyn.set_Prop("Matchcode", oExchangeContact.CompanyName);
                oDyn.set_Prop("Name1", oExchangeContact.CompanyName);
            }

            // Unlike the private mapping, both phone fields come from business numbers.
            oDyn.set_Prop("PhoneNr", sGetPhoneNumber(oExchangeContact, PhoneNumberKey.BusinessPhone));
            oDyn.set_Prop("PhoneNr2", sGetPhoneNumber(oExchangeContact, PhoneNumberKey.BusinessPhone2));
            oDyn.set_Prop("FaxNr", sGetPhoneNumber(oExchangeContact, PhoneNumberKey.BusinessFax));
            oDyn.set_Prop("MobilePhone", sGetPhoneNumber(oExchangeContact, PhoneNumberKey.MobilePhone));
            oDyn.set_Prop("Email", sGetEMail(oExchangeContact, EmailAddressKey.EmailAddress1)); //Business
            oDyn.set_Prop("Homepage", oExchangeContact.BusinessHomePage);

            try
            {
                oDyn.set_Prop("MemoText",ExchangeMethods.msGetBodyText(oExchangeContact));
            }
            catch (Exception ex) { oClientInfo.LogSysEvent("Exchange MemoText 2  " + ex.Message + " " + ex.StackTrace); } // ignore memos with corrupt rtf

            // Same clear-when-missing rule as the private mapping, but for the business address.
            if (oExchangeContact.PhysicalAddresses.Contains(PhysicalAddressKey.Business))
            {
                Microsoft.Exchange.WebServices.Data.PhysicalAddressEntry oAdresse = oExchangeContact.PhysicalAddresses[PhysicalAddressKey.Business];
                oDyn.set_Prop("Street", oAdresse.Street);
                oDyn.set_Prop("City", oAdresse.City);
                oDyn.set_Prop("PostalCode", oAdresse.PostalCode);
                oDyn.set_Prop("Country", sGetCountryID(oClientInfo, oAdresse.CountryOrRegion));
            }
            else
            {
                oDyn.set_Prop("Street", "");
                oDyn.set_Prop("City", "");
                oDyn.set_Prop("PostalCode", "");
                oDyn.set_Prop("Country", "");
            }

            // Example: "Acme" in "Springfield" gives the matchcode "Acme, Springfield".
            if (oDyn.get_sProp("Matchcode", "").Length > 0 && oDyn.get_sProp("City", "").Length > 0)
                oDyn.set_Prop("Matchcode", oDyn.get_sProp("Matchcode", "") + ", " + oDyn.get_sProp("City", ""));
        }

        /// <summary>
        /// Fills only company-level fields for an address that has a contact under it. Values are
        /// set only where Exchange has them, so that several contacts sharing one address do not
        /// clear each other's data.
        /// </summary>
        private static void mFillAddressOnAddressWithContact(ClientInfo oClientInfo, Contact oExchangeContact, DynamicObject oDyn, bool bExistingCompanyAddressFound, string sCompanyAddrTitle)
        {
            oDyn.set_Prop("AddrTitle", sCompanyAddrTitle);

            if (oExchangeContact.CompanyName.Length > 0)
            {
                oDyn.set_Prop("Matchcode", oExchangeContact.CompanyName);
                oDyn.set_Prop("Name1", oExchangeContact.CompanyName);
            }

            // When there is no business address, the existing address fields are left untouched,
            // unlike in the other two fill methods.
            if (oExchangeContact.PhysicalAddresses.Contains(PhysicalAddressKey.Business))
            {
                Microsoft.Exchange.WebServices.Data.PhysicalAddressEntry oAdresse = oExchangeContact.PhysicalAddresses[PhysicalAddressKey.Business];
                oDyn.set_Prop("Street", oAdresse.Street);
                oDyn.set_Prop("City", oAdresse.City);
                oDyn.set_Prop("PostalCode", oAdresse.PostalCode);
                oDyn.set_Prop("Country", sGetCountryID(oClientInfo, oAdresse.CountryOrRegion));

                // The city is appended only when the address was not found or linked beforehand,
                // which in the calling code means a newly created address.
                if (bExistingCompanyAddressFound == false)
                {
                    if (oDyn.get_sProp("Matchcode", "").Length > 0 && oDyn.get_sProp("City", "").Length > 0)
                        oDyn.set_Prop("Matchcode", oDyn.get_sProp("Matchcode", "") + ", " + oDyn.get_sProp("City", ""));
                }
            }


            // The homepage is written only when non-empty, so an existing value is never cleared
            // from here.
            if (oExchangeContact.BusinessHomePage != null && oExchangeContact.BusinessHomePage.Length > 0) oDyn.set_Prop("Homepage", oExchangeContact.BusinessHomePage);
            // The company phone is taken from BusinessPhone2, because BusinessPhone goes to the
            // contact's own PhoneNr. Both phone and fax are cleared when missing.
            oDyn.set_Prop("PhoneNr", sGetPhoneNumber(oExchangeContact, PhoneNumberKey.BusinessPhone2));
            oDyn.set_Prop("FaxNr", sGetPhoneNumber(oExchangeContact, PhoneNumberKey.BusinessFax));

        }

        /// <summary>
        /// Maps the person-level data of a contact that sits under a company address: names,
        /// birthday, personal and business numbers, the home address, and the Other address as the
        /// Company* fields.
        /// </summary>
        private static void mFillContactOnAddressWithContact(ClientInfo oClientInfo, Contact oExchangeContact, DynamicObject oDyn)
        {

            // Unlike the private mapping, the matchcode comes from DisplayName and falls back to
            // "Surname GivenName".
            if (oExchangeContact.CompleteName != null) oDyn.set_Prop("AddrTitle", oExchangeContact.CompleteName.Title);
            if (oExchangeContact.DisplayName != null && oExchangeContact.DisplayName.Length > 0) oDyn.set_Prop("Matchcode", oExchangeContact.DisplayName);

            oDyn.set_Prop("LastName", oExchangeContact.Surname);
            oDyn.set_Prop("FirstName", oExchangeContact.GivenName);
            // If both names are null, this yields a single space, which is not empty, so the
            // caller's placeholder text is not used.
            if (oDyn.get_sProp("Matchcode", "").bIsNullOrEmpty()) oDyn.set_Prop("Matchcode", oExchangeContact.Surname + " " + oExchangeContact.GivenName);

            DateTime dtBirthDate = new DateTime();
            // TryGetProperty leaves the default DateTime when Birthday is absent, and that default
            // is used below to mean "no birthday".
            oExchangeContact.TryGetProperty(ContactSchema.Birthday, out dtBirthDate); 
            // A missing birthday is written as an empty value, so one removed in Exchange is
            // cleared locally.
            if (dtBirthDate != new DateTime()) oDyn.set_Prop("BirthDate", dtBirthDate);
            else oDyn.set_Prop("BirthDate", "");

            oDyn.set_Prop("Department", gsGetDepartmentName(oClientInfo, oExchangeContact.Department));
            oDyn.set_Prop("Position", gsGetPositionName(oClientInfo, oExchangeContact.JobTitle));

            oDyn.set_Prop("PhoneNr", sGetPhoneNumber(oExchangeContact, PhoneNumberKey.BusinessPhone));
            // MobilePhonePrivate is filled from HomePhone2, not from a mobile entry.
            oDyn.set_Prop("PhoneNrPrivate", sGetPhoneNumber(oExchangeContact, PhoneNumberKey.HomePhone));
            oDyn.set_Prop("MobilePhonePrivate", sGetPhoneNumber(oExchangeContact, PhoneNumberKey.HomePhone2));
            oDyn.set_Prop("MobilePhone", sGetPhoneNumber(oExchangeContact, PhoneNumberKey.MobilePhone));

            oDyn.set_Prop("FaxNrPrivate", sGetPhoneNumber(oExchangeContact, PhoneNumberKey.HomeFax));
            oDyn.set_Prop("FaxNr", sGetPhoneNumber(oExchangeContact, PhoneNumberKey.OtherFax));
            oDyn.set_Prop("Email", sGetEMail(oExchangeContact, EmailAddressKey.EmailAddress1)); // Business
            oDyn.set_Prop("EMailPrivate", sGetEMail(oExchangeContact, EmailAddressKey.EmailAddress2));
            

            oDyn.set_Prop("Homepage", oExchangeContact.BusinessHomePage);

            // The home address goes to the contact's own address fields and is cleared when
            // missing.
            if (oExchangeContact.PhysicalAddresses.Contains(PhysicalAddressKey.Home))
            {
                Microsoft.Exchange.WebServices.Data.PhysicalAddressEntry oAdresse = oExchangeContact.PhysicalAddresses[PhysicalAddressKey.Home];
                oDyn.set_Prop("Street", oAdresse.Street);
                oDyn.set_Prop("City", oAdresse.City);
                oDyn.set_Prop("PostalCode", oAdresse.PostalCode);
                oDyn.set_Prop("Country", sGetCountryID(oClientInfo, oAdresse.CountryOrRegion));
            }
            else
            {
                oDyn.set_Prop("Street", "");
                oDyn.set_Prop("City", "");
                oDyn.set_Prop("PostalCode", "");
                oDyn.set_Prop("Country", "");
            }

            // The Other address fills the Company* fields.
            if (oExchangeContact.PhysicalAddresses.Contains(PhysicalAddressKey.Other))
            {
                Microsoft.Exchange.WebServices.Data.PhysicalAddressEntry oAdresse = oExchangeContact.PhysicalAddresses[PhysicalAddressKey.Other];

                oDyn.set_Prop("CompanyStreet", oAdresse.Street);
                oDyn.set_Prop("CompanyCity", oAdresse.City);
                oDyn.set_Prop("CompanyPostalCode", oAdresse.PostalCode);
                // Exchange's state value is not mapped, so CompanyState is always written empty.
                oDyn.set_Prop("CompanyState", "");
                oDyn.set_Prop("CompanyCountry", sGetCountryID(oClientInfo, oAdresse.CountryOrRegion));
            }
            else
            {
                oDyn.set_Prop("CompanyStreet", "");
                oDyn.set_Prop("CompanyCity", "");
                oDyn.set_Prop("CompanyPostalCode", "");
                oDyn.set_Prop("CompanyState", "");
                oDyn.set_Prop("CompanyCountry", "");
            }


        }

        /// <summary>
        /// Addresses are flagged as favorite only when the connection's AddressSyncFromDorrador
        /// mode is "Favorites"; every other mode leaves the flag as it is.
        /// </summary>
        private static void gSetAddressAsFavorite(ClientInfo oClientInfo, int lConnectionID, int lAddressID)
        {

            // The mode is compared by exact string; any other value, including empty, leaves
            // IsFavorite as it is.
            string sImportMode = DataMethods.gsGetDBValue(oClientInfo, "AddressSyncFromDorrador", "TdExchangeConnections", "ExchangeConnectionID=" + lConnectionID);
            switch (sImportMode)
            {

                case "Favorites":
                    // -1 is used as the true value, in line with Inactive=-1 elsewhere in this
                    // file.
                    DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", "IsFavorite=-1", "AddressID=" + lAddressID);
                    break;

            }
        }
        /// <summary>
        /// Returns the department code for a description and creates the lookup row when the
        /// description is new. Any exception returns "", so a failing lookup never breaks the
        /// contact save.
        /// </summary>
        public static string gsGetDepartmentName(ClientInfo oClientInfo, string sDepartmentDesc)
        {
            try
            {
                string sOutput;
                // Null or empty input returns "" without touching the table.
                if (sDepartmentDesc != null && sDepartmentDesc.Length > 0)
                {
                    // The description is cut to 50 characters before both the lookup and the
                    // insert, so the stored description and later lookups match.
                    if (sDepartmentDesc.Length > 50) sDepartmentDesc = sDepartmentDesc.Substring(0, 50); // limit length
                    // The first match is by the full description text, not by code.
                    sOutput = DataMethods.gsGetDBValue(oClientInfo, "ContactDepartmentName", "tdContactDepartments", "ContactDepartmentDesc=" + sDepartmentDesc.gsStr2Sql());

                    if (sOutput.bIsNullOrEmpty())
                    {
                        // Descriptions of up to 8 characters are used as the code unchanged;
                        // longer ones get an 8-character prefix and a two-digit counter.
                        if (sDepartmentDesc.Length > 8)
                        {
                            sOutput = sDepartmentDesc.Substring(0, 8);
                            // Finds the highest existing code made of the same prefix plus two
                            // digits. Example: "Marketing Services" gives the prefix "Marketin";
                            // with "Marketin04" existing, the new code is "Marketin05", and with
                            // none it is "Marketin01".
                            sOutput = DataMethods.gsGetDBValue(oClientInfo, "MAX(ContactDepartmentName)", "tdContactDepartments", "ContactDepartmentName LIKE " + (sOutput + "[0-9][0-9]").gsStr2Sql());
                            if (sOutput.bIsNullOrEmpty())
                                sOutput = sDepartmentDesc.Substring(0, 8) + "01";
                            else if (sOutput.Length == 10)
                                sOutput = sOutput.Substring(0, 8) + (DataTypeFunctions.glCInt(sOutput.Substring(8, 2)) + 1).ToString("00");
                            else
                                sOutput = sDepartmentDesc.Substring(0, 8) + "01";
                        }
                        else
                        {
                            // For example, "Sales" becomes both the code and the description.
                            sOutput = sDepartmentDesc;
                        }

                        // Stores the new code together with the (possibly shortened) description,
                        // so the next contact with this description finds it through the first
                        // lookup.
                        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdContactDepartments (ContactDepartmentName,ContactDepartmentDesc) " +
                                                          " VALUEs (" + sOutput.gsStr2Sql() + "," + sDepartmentDesc.gsStr2Sql() + ")");
                    }
                }
                else
                    sOutput = "";

                return sOutput;
            }
            catch
            {
                // The caller then stores an empty department.
                return "";
            }
        }

        /// <summary>
        /// Same scheme as gsGetDepartmentName, but for positions. Example: "Project Manager" with
        /// "Project 02" existing gives "Project 03", and "CEO" becomes its own code; exceptions
        /// return "".
        /// </summary>
        public static string gsGetPositionName(ClientInfo oClientInfo, string sPositionDesc)
        {
            try
            {
                string sOutput;
                if (sPositionDesc != null && sPositionDesc.Length > 0)
                {
                    if (sPositionDesc.Length > 50) sPositionDesc = sPositionDesc.Substring(0, 50); // limit length
                    sOutput = DataMethods.gsGetDBValue(oClientInfo, "ContactPositionName", "tdContactPositions", "ContactPositionDesc=" + sPositionDesc.gsStr2Sql());

                    if (sOutput.bIsNullOrEmpty())
                    {
                        if (sPositionDesc.Length > 8)
                        {
                            sOutput = sPositionDesc.Substring(0, 8);
                            sOutput = DataMethods.gsGetDBValue(oClientInfo, "MAX(ContactPositionName)", "tdContactPositions", "ContactPositionName LIKE " + (sOutput + "[0-9][0-9]").gsStr2Sql());
                            if (sOutput.bIsNullOrEmpty())
                                sOutput = sPositionDesc.Substring(0, 8) + "01";
                            else if (sOutput.Length == 10)
                                sOutput = sOutput.Substring(0, 8) + (DataTypeFunctions.glCInt(sOutput.Substring(8, 2)) + 1).ToString("00");
                            else
                                sOutput = sPositionDesc.Substring(0, 8) + "01";
                        }
                        else
                        {
                            sOutput = sPositionDesc;
                        }

                        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdContactPositions (ContactPositionName,ContactPositionDesc)  VALUEs (" + sOutput.gsStr2Sql() + "," + sPositionDesc.gsStr2Sql() + ")");
                    }
                }
                else
                    sOutput = "";

                return sOutput;
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Turns stored RTF into plain text through a WinForms RichTextBox. If conversion fails,
        /// the input is returned unchanged.
        /// </summary>
        private static string gsGetPlainTextFromRTF(string sRTFText)
        {
            string sRtfConvert = "";
            try
            {
                // Null or empty input gives "" without creating a control.
                if (sRTFText.bIsNullOrEmpty())
                    sRtfConvert = "";
                else
                {
                    // Placeholder tokens are replaced with the characters they name before
                    // parsing: an apostrophe, three spaces, an escaped newline, and four
                    // backslashes.
                    sRTFText = sRTFText.Replace("{APO}", "'");
                    sRTFText = sRTFText.Replace("{TAB}", "   ");
                    sRTFText = sRTFText.Replace("{NL}", "\\n");
                    sRTFText = sRTFText.Replace("{CRLF}", "\\n");
                    sRTFText = sRTFText.Replace("{DBS}", "\\\\\\\\");
                    // The control is disposed after the text is read, since only its RTF parser is
                    // needed.
                    using (RichTextBox oConvert = new RichTextBox())
                    {
                        oConvert.Rtf = sRTFText;
                        sRtfConvert = oConvert.Text;
                    }
                    sRtfConvert = sRtfConvert.Replace("owidctlpar", "");
                }
            }
            catch
            {
                // The caller receives the raw RTF text instead of an error.
                sRtfConvert = sRTFText;
            }
            return sRtfConvert;
        }

        /// <summary>
        /// Maps Exchange's free-text country to a CountryID by exact match on CountryDesc.
        /// </summary>
        private static string sGetCountryID(ClientInfo oClientInfo, string sCountryOrRegion)
        {
            string sCountryID = DataMethods.gsGetDBValue(oClientInfo, "CountryID", "tdCountries", "CountryDesc=" + sCountryOrRegion.gsStr2Sql());
            // An unknown or empty description falls back to "CH".
            if (sCountryID.bIsNullOrEmpty()) sCountryID = "CH";
            return sCountryID;
        }

        /// <summary>
        /// Returns "" when the key is absent, instead of reading a missing key from the dictionary.
        /// </summary>
        private static string sGetPhoneNumber(Contact oExchangeContact, PhoneNumberKey oPhoneNumberKey)
        {
            if (oExchangeContact.PhoneNumbers.Contains(oPhoneNumberKey)) return oExchangeContact.PhoneNumbers[oPhoneNumberKey];
            else return "";
        }

        /// <summary>
        /// Only the address part of the entry is returned; a missing key gives "".
        /// </summary>
        private static string sGetEMail(Contact oExchangeContact, EmailAddressKey oEmailAddressKey)
        {
            if (oExchangeContact.EmailAddresses.Contains(oEmailAddressKey)) return oExchangeContact.EmailAddresses[oEmailAddressKey].Address;
            else return "";
        }


        /// <summary>
        /// Applies an Exchange deletion as deactivation: rows are set to Inactive=-1 with date and
        /// owner, never removed. The contact link is searched first, then an address without
        /// contact, and the method returns true in every case.
        /// </summary>
        public static bool gbDeleteRemoteAddressInLocal(ClientInfo oClientInfo, int lConnectionID, string sItemID, string sConnectionOwner)
        {
            int lAddressID = 0;
            int lContactID = 0;

            // The case-sensitive collation matters because Exchange item ids can differ only by
            // letter case.
            lContactID = DataMethods.glGetDBValue(oClientInfo, "Contactid", "vwExchangeAddresses ea " + StringFunctions.vbCrLf() +
                                                                                                "LEFT JOIN tdExchangeRecordItems eriContact ON ea.ContactID=eriContact.RecordID AND eriContact.EntityID=1050  AND eriContact.ExchangeConnectionID IN (" + lConnectionID + ")" + StringFunctions.vbCrLf(),
                                                                                                "ContactID>0 AND eriContact.ExchangeItemID=" + sItemID.gsStr2Sql() + "  COLLATE Latin1_General_CS_AS ");

            // The address is searched only when no contact matched, and only among rows with
            // ContactID=0.
            if (lContactID == 0)
                lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "vwExchangeAddresses ea " + StringFunctions.vbCrLf() +
                                                                                         "LEFT JOIN TdExchangeRecordItems eriAddress ON ea.AddressID=eriAddress.RecordID AND eriAddress.EntityID=1000  AND eriAddress.ExchangeConnectionID IN (" + lConnectionID + ") " + StringFunctions.vbCrLf(),
                                                                                         "ContactID=0 AND eriAddress.ExchangeItemID=" + sItemID.gsStr2Sql() + "  COLLATE Latin1_General_CS_AS ");


            // A linked contact deactivates only that contact; its company address stays active for
            // the other contacts.
            if (lContactID > 0)
            {
                // The Inactive=0 condition keeps an already inactive contact from getting a new
                // change date and user.
                DataMethods2.glDBUpdate(oClientInfo, "tdContacts", "Inactive=-1,ChangeDate=" + DateTime.Now.gsDateTime2Sql() + ",ChangeUser=" + sConnectionOwner.gsStr2Sql(), "Inactive=0 AND ContactID=" + lContactID);
                ChangeLogMethods.gbWriteChangeLogChange(oClientInfo, "Contacts", lContactID.ToString(), "", "Inactive", "0", "-1");
            }
            else if (lAddressID > 0)
            {
                // The active contacts are read before they are deactivated, so each one can be
                // logged individually below.
                Recordset oRs = DataMethods.grsGetDBRecordset(oClientInfo, "ContactID", "tdContacts", "Inactive=0 AND AddressID=" + lAddressID);

                // A standalone address takes every active contact under it along into
                // deactivation.
                DataMethods2.glDBUpdate(oClientInfo, "tdContacts", "Inactive=-1,ChangeDate=" + DateTime.Now.gsDateTime2Sql() + ",ChangeUser=" + sConnectionOwner.gsStr2Sql(), "Inactive=0 AND AddressID=" + lAddressID);
                while (!oRs.EOF)
                {
                    ChangeLogMethods.gbWriteChangeLogChange(oClientInfo, "Contacts", oRs.get_Item("ContactID").sValue, "", "Inactive", "0", "-1");
                    oRs.MoveNext();
                }

                // The address itself is deactivated after its contacts, with the same Inactive=0
                // guard.
                DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", "Inactive=-1,ChangeDate=" + DateTime.Now.gsDateTime2Sql() + ",ChangeUser=" + sConnectionOwner.gsStr2Sql(), "Inactive=0 AND AddressID=" + lAddressID);
                ChangeLogMethods.gbWriteChangeLogChange(oClientInfo, "Addresses", lAddressID.ToString(), "", "Inactive", "0", "-1");
                return true;
            }
            // When neither lookup matched, nothing is changed and true is still returned.
            return true;
        }

        /// <summary>
        /// Creates a new address by copying the template row within a transaction. Returns the new
        /// id, 0 when the commit fails, and rethrows after rollback on error.
        /// </summary>
        public static int glCopyAddress(ClientInfo oClientInfo, int lTemplateAddressID)
        {
            try
            {
                // The transaction covers the insert and the update below, so a half-initialised
                // copy is not left behind.
                oClientInfo.oDataConn.gbBeginTrans(oClientInfo);

                Recordset oRsAddressNew = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAddresses", "AddressID = " + lTemplateAddressID);
                // A template id of 0 or a missing template gives an empty new row, so a blank
                // address is created.
                if (oRsAddressNew.EOF) oRsAddressNew.AddNew();

                string sFieldNames = "";

                // The new id replaces the template's id in the copied row before the insert
                // statement is built.
                int lAddressIDNew = RecordID.glGetNextRecordID(oClientInfo, "tdAddresses");
                oRsAddressNew.get_Fields("AddressID").Value = lAddressIDNew;

                // The insert statement is built from the full recordset row, so every template
                // column value is copied.
                sFieldNames = DataTools.gsGetInsertStmt(oRsAddressNew, "tdAddresses");
                DataMethods2.glDBExecute(oClientInfo, sFieldNames);
                oRsAddressNew = null;

                // Resets fields that must not be copied from the template. Creation is stamped
                // with the current user here, and gsSaveRemoteAddressToLocal2 later overwrites it
                // with the Exchange creation data.
                string sqlExpr = "AddressERPID = NULL " + ", CreationDate=" + DateTime.Now.gsDateTime2Sql() + ", CreationUser=" + oClientInfo.oClientProperties.sCurrentUser.gsStr2Sql() + ", ChangeDate=NULL, ChangeUser=NULL";

                DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", sqlExpr, "AddressID=" + lAddressIDNew);
                // Callers then treat 0 as "no address", which makes the save fail later rather
                // than here.
                if (oClientInfo.oDataConn.gbCommitTrans(oClientInfo))
                    return lAddressIDNew;
                else
                    return 0;


            }
            catch (Exception ex)
            {

                // Logged before the rollback; the exception is then passed on to the caller, whose
                // catch records it in oErrors.
                oClientInfo.LogSysEvent("Error in glCopyAddress: " + ex.Message);
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                throw ex;
            }
        }

    }
}
