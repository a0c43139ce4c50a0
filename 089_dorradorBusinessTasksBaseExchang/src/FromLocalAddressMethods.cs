/*
 * Pushes local address and contact rows to the Contacts folder of an Exchange mailbox, and removes
 * them there again through a queue of pending deletes. gSyncLocalItems picks the rows of
 * VwExchangeAddresses that changed since their last sync on one connection. It hands each row to
 * gSyncLocalItem, which finds or creates the Exchange contact, fills it through one of three
 * mapping methods, saves it and records the Exchange item id with
 * ExchangeMethods.gUpdateExchangeItem. The mark and unmark methods add or remove
 * TdExchangePendingDeletes rows keyed by Exchange item id. gDeleteLocalPendingItems later uses
 * those rows to soft-delete the items in Exchange. gbDeleteAllLocalAddresses removes the addresses
 * a connection imported and clears that connection's sync state.
 */
namespace dorrador.BusinessTasks.Base.ExchangeConnector
{
  using System;
  using dorrador.Sys.Data;
  using dorrador.Sys.Tools;
  using dorrador.Sys.Permissions;

  using Microsoft.Exchange.WebServices.Data;

  #region public class FromLocalAddressMethods
  /// <summary>
  /// Static helpers only; the single shared state is the read-only title property definition, so
  /// calls for different connections do not affect each other inside this class.
  /// </summary>
  public class FromLocalAddressMethods
  {
      /// <summary>
      /// Extended MAPI string property, addressed by its numeric tag, that receives
      /// AddressAddrTitle or ContactAddrTitle. The mapping methods write it only when the title is
      /// non-empty, so clearing the title locally leaves the value already stored on an existing
      /// Exchange contact unchanged.
      /// </summary>
      private static readonly ExtendedPropertyDefinition oTitleProperty = new ExtendedPropertyDefinition(
          0x3A45, MapiPropertyType.String);
     #region public static void gSyncLocalItems()
     /// <summary>
     /// Runs one sync pass for one connection. It reads the sync mode and owner initials, builds
     /// the WHERE clause, loads the matching rows and calls gSyncLocalItem for each, then stamps
     /// the connection's LastSyncDate. gSyncLocalItem catches its own errors except HTTP 401, which
     /// it rethrows. Such a 401, or any failure while building or running the query, lands in the
     /// catch below: the remaining rows are skipped and LastSyncDate is not updated.
     /// </summary>
     public static void gSyncLocalItems(ClientInfo oClientInfo, 
       int               lConnectionID,
       string            sConnectionOwner, 
       string            sCompanyAddrTitle,
       ExchangeService   oExchangeService,
       bool              bLogInfo)
     {
       try
       {
         // The mode string selects the filter below. "MyFavorites" and "Favorites" have their own
         // cases; any other value, including the empty default for a missing row, uses the
         // change-only default clause.
         string sSyncFromDorraDor = DataMethods.gsGetDBValue(oClientInfo, "AddressSyncFromDorrador", 
           "TdExchangeConnections", "ExchangeConnectionID=" + lConnectionID, "");
         Recordset rsAddress;
         string sWhere = "";
         // The owner initials feed both the personal-favorite subqueries and the permission
         // clause, so the query returns what that user may see and has marked.
         string sOwnerUserInitial = DataMethods.gsGetDBValue(oClientInfo, "OwnerUserInitial", 
           "TdExchangeConnections", "ExchangeConnectionID=" + lConnectionID, "");
         // Selects an address the owner marked with IsMyFavorit=-1 that was created or changed at
         // or after its own record item's LastSyncDate. It also selects a contact marked
         // IsMyFavorite=-1 by the owner that changed after its record item's LastSyncDate. A NULL
         // LastSyncDate, which covers both a missing join row and a never-synced item, always
         // qualifies. Because the test is >=, a row changed at the exact sync instant is sent
         // again.
         string sClauseMyFavorites="(AddressID IN (SELECT AddressID FROM tdAddressUserSettings WHERE IsMyFavorit=-1 AND UserInitials=" 
           + sOwnerUserInitial.gs2Sql() + ")" + StringFunctions.vbCrLf()
           + " AND (AddressCreationDate>=eriAddress.LastSyncDate " + StringFunctions.vbCrLf()
           + " OR AddressChangeDate>=eriAddress.LastSyncDate OR eriAddress.LastSyncDate IS NULL)" + StringFunctions.vbCrLf()
           + ")" + StringFunctions.vbCrLf()
           + " OR " + StringFunctions.vbCrLf()
           +"(ContactID IN (SELECT ContactID FROM tdContactUserSettings WHERE IsMyFavorite=-1 AND UserInitials=" + sOwnerUserInitial.gs2Sql() + ") " + StringFunctions.vbCrLf()
           +" AND (ContactCreationDate>=eriContact.LastSyncDate " + StringFunctions.vbCrLf()
           + " OR ContactChangeDate>=eriContact.LastSyncDate OR eriContact.LastSyncDate IS NULL) " + StringFunctions.vbCrLf()
           + ")";
         // Global favorites: rows with AddressIsFavorite=-1 whose address part changed since its
         // sync, or which carry a contact (ContactID>0) whose contact part changed since its sync.
         string sClauseFavorites="";
         sClauseFavorites = sClauseFavorites.gsClauseAnd("AddressIsFavorite=-1 " + StringFunctions.vbCrLf());
         sClauseFavorites = sClauseFavorites.gsClauseAnd("((AddressCreationDate>=eriAddress.LastSyncDate " + StringFunctions.vbCrLf() +
           " OR AddressChangeDate>=eriAddress.LastSyncDate OR eriAddress.LastSyncDate IS NULL)" + StringFunctions.vbCrLf() 
           + " OR (ContactID>0 AND (ContactCreationDate>=eriContact.LastSyncDate " + StringFunctions.vbCrLf()
           + " OR ContactChangeDate>=eriContact.LastSyncDate OR eriContact.LastSyncDate IS NULL))) " + StringFunctions.vbCrLf());
         // Default mode: the same change test with no favorite restriction. Any row whose address
         // or contact part is new, changed, or has never been synced on this connection is
         // selected.
         string sClauseDefault= "((AddressCreationDate>=eriAddress.LastSyncDate " + StringFunctions.vbCrLf() 
           + " OR AddressChangeDate>=eriAddress.LastSyncDate OR eriAddress.LastSyncDate IS NULL) " + StringFunctions.vbCrLf() 
           + " OR (ContactID>0 AND (ContactCreationDate>=eriContact.LastSyncDate " + StringFunctions.vbCrLf() 
           + " OR ContactChangeDate>=eriContact.LastSyncDate OR eriContact.LastSyncDate IS NULL))) " + StringFunctions.vbCrLf();
         // Example: with mode "Favorites" the clause becomes "((MyFavorites clause) OR (Favorites
         // clause))", so the owner's personal favorites and the globally flagged addresses are
         // both sent in one pass.
         switch (sSyncFromDorraDor)
         {
           case "MyFavorites":
             sWhere = sWhere.gsClauseAnd(sClauseMyFavorites);
             break;
           case "Favorites":
             sWhere = sWhere.gsClauseAnd("((" + sClauseMyFavorites + ") " + StringFunctions.vbCrLf() + 
             " OR " + StringFunctions.vbCrLf() + " (" + sClauseFavorites + "))" + StringFunctions.vbCrLf());
             break;
           default:
             sWhere = sWhere.gsClauseAnd(sClauseDefault);
             break;
         }
         // Skips rows that already have a record item on this connection (ExchangeRecordItemID >
         // 0) but no stored ExchangeItemID. isNull turns a missing LEFT JOIN row into 0, so rows
         // never seen on this connection still pass. The next line applies the same rule to the
         // contact join.
         sWhere = sWhere.gsClauseAnd("NOT (isNull(eriAddress.ExchangeRecordItemID,0)>0 AND eriAddress.ExchangeItemID IS NULL)");
         sWhere = sWhere.gsClauseAnd("NOT (isNull(eriContact.ExchangeRecordItemID,0)>0 AND eriContact.ExchangeItemID IS NULL)");

         // The owner's entity permissions are applied through an EXISTS subquery on tdAddresses
         // correlated with ea.AddressID. When the permission helper returns an empty clause, no
         // permission filter is added.
         string   sPermission = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses",  sOwnerUserInitial);
         if (sPermission.bIsNotNullOrEmpty())
         {
           sPermission = "EXISTS (SELECT 1 from tdAddresses WHERE ea.AddressID=tdAddresses.AddressID AND " + sPermission + ")";
           sWhere = sWhere.gsClauseAnd(sPermission);   
         }         

         rsAddress = DataMethods.grsGetDBRecordset(oClientInfo, 
             "ea.*," + StringFunctions.vbCrLf() +
             " eriAddress.ExchangeItemID AS AddressExchangeItemID, " + StringFunctions.vbCrLf() +
             " eriAddress.ExchangeConnectionID AS AddressExchangeConnectionID, " + StringFunctions.vbCrLf() +
             " eriAddress.LastSyncDate AS AddressLastSyncDate, " + StringFunctions.vbCrLf() +
             " eriContact.ExchangeItemID AS ContactExchangeItemID, " + StringFunctions.vbCrLf() +
             " eriContact.ExchangeConnectionID AS ContactExchangeConnectionID, " + StringFunctions.vbCrLf() +
             " eriContact.LastSyncDate AS ContactLastSyncDate " + StringFunctions.vbCrLf(),
             "VwExchangeAddresses ea " + StringFunctions.vbCrLf() +
             "LEFT JOIN TdExchangeRecordItems eriAddress ON ea.AddressID=eriAddress.RecordID AND eriAddress.EntityID=1000 " +
             " AND eriAddress.ExchangeConnectionID IN (" + lConnectionID + ") " + StringFunctions.vbCrLf() +
             "LEFT JOIN TdExchangeRecordItems eriContact ON ea.ContactID=eriContact.RecordID AND eriContact.EntityID=1050 " +
             " AND eriContact.ExchangeConnectionID IN (" + lConnectionID + ")" + StringFunctions.vbCrLf(),
             sWhere,
             "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
         // Each row is copied into a fresh DynamicObject, so gSyncLocalItem reads the columns by
         // name and never touches the recordset cursor.
         while (!rsAddress.EOF)
         {
           DynamicObject oDynObjAddress = new DynamicObject();

           DynamicObjectTools.gbInit(oDynObjAddress, rsAddress);
           gSyncLocalItem(oClientInfo, lConnectionID, sConnectionOwner, oExchangeService, oDynObjAddress, sSyncFromDorraDor, sCompanyAddrTitle);
           rsAddress.MoveNext();
         }
         // Reached only when every row was handled without an exception escaping; the stamp uses
         // the local clock.
         DataMethods2.glDBUpdate(oClientInfo, "TdExchangeConnections", "LastSyncDate=" + DateTime.Now.gsDateTime2Sql(),
           "ExchangeConnectionID=" + lConnectionID);
       }
       catch (Exception ex)
       {
         // HTTP 401 from Exchange sets InActive=-1 on the connection. Every other error is only
         // logged, and only when bLogInfo is true.
         if (ex.InnerException is System.Net.WebException)
         {
           System.Net.WebException oWebException = (System.Net.WebException)ex.InnerException;
           if (oWebException.Response is System.Net.HttpWebResponse)
           {
             System.Net.HttpWebResponse oResponse = (System.Net.HttpWebResponse)oWebException.Response;
             System.Net.HttpStatusCode oStatusCode = oResponse.StatusCode;
             if (oStatusCode == System.Net.HttpStatusCode.Unauthorized)
             {
               //Keine Schreibberechtigung auf Exchangekonto 
               DataMethods2.glDBUpdate(oClientInfo, "tdExchangeConnections", "InActive=-1", "ExchangeConnectionID=" + lConnectionID);
             }
           }
         }
         if (bLogInfo)
           oClientInfo.LogSysEvent("Exchange Address gSyncLocalItems: ConnectionID:" + lConnectionID +" / "+ ex.Message);
       }
     }
     #endregion public static void gSyncLocalItems()

     #region public static void gSyncLocalItem()
     /// <summary>
     /// Syncs one view row. If ContactID &gt; 0 and the contact is inactive, its Exchange items are
     /// queued for deletion and the method returns. Otherwise, if the address is inactive, the
     /// address is queued instead. Example: ContactID 7 active but AddressInActive true takes the
     /// address branch. In both branches the record item is updated with an empty item id and the
     /// current time.
     /// </summary>
     public static void gSyncLocalItem(ClientInfo oClientInfo, 
       int               lConnectionID,
       string            sConnectionOwner, 
       ExchangeService   oExchangeService, 
       DynamicObject     oDynObjAddress,
       string            sSyncFromDorraDor,
       string            sCompanyAddrTitle)
     {
       try
       {
         int lAddressID = oDynObjAddress.get_lProp("AddressID", 0);
         int lContactID = oDynObjAddress.get_lProp("ContactID", 0);

         if (lContactID > 0 && oDynObjAddress.get_bProp("ContactInActive", false))
         {
           // Empty initials make the mark cover record items on every connection, not only
           // lConnectionID, and prevent the cascade to contacts.
           gbMarkForDeletingContact(oClientInfo, lContactID, "");
           ExchangeMethods.gUpdateExchangeItem(oClientInfo, lConnectionID, wfEnumEntities.Contacts, lContactID, "", DateTime.Now);
           return;
         }
         else if (oDynObjAddress.get_bProp("AddressInActive", false))
         {
           gbMarkForDeletingAddress(oClientInfo, lAddressID, "");
           ExchangeMethods.gUpdateExchangeItem(oClientInfo, lConnectionID, wfEnumEntities.Addresses, lAddressID, "", DateTime.Now);
           return;
         }

         Contact  oExchangeContact;
         bool     bNew = false;

         // An existing Exchange item is looked up only if the row's own stored id is non-empty. A
         // contact row uses ContactExchangeItemID and an address-only row uses
         // AddressExchangeItemID; otherwise a new contact is created.
         if ((lContactID > 0 && oDynObjAddress.get_sProp("ContactExchangeItemID", "").Length > 0) ||
             (lContactID == 0 && oDynObjAddress.get_sProp("AddressExchangeItemID", "").Length > 0))
         {
           SearchFilter sf;
           
           if (lContactID > 0)
             sf = new SearchFilter.IsEqualTo(ItemSchema.Id, oDynObjAddress.get_sProp("ContactExchangeItemID", "")); 
           else
             sf = new SearchFilter.IsEqualTo(ItemSchema.Id, oDynObjAddress.get_sProp("AddressExchangeItemID", ""));

           // Searches the Contacts folder by item id; only the first result is used. If nothing is
           // found, for example because the item was deleted in Exchange, the code falls through
           // to creating a new contact, so the item is recreated.
           FindItemsResults<Item> fiResults = oExchangeService.FindItems(
             WellKnownFolderName.Contacts,
             sf,
             new ItemView(10)
             );
           if (fiResults.TotalCount > 0)
           {
             oExchangeContact = (Contact)fiResults.Items[0];
             // Load fetches the item's properties so LastModifiedTime and the phone, e-mail and
             // address collections are current before comparing and mapping.
             oExchangeContact.Load();
             
             if (lContactID > 0)
             {
               // Exchange wins when its copy is newer. Example: local change at 10:00 and Exchange
               // modification at 10:05 returns without writing or updating the record item. A row
               // with no change date defaults to DateTime.MinValue and is therefore never pushed
               // over an existing item.
               if (oDynObjAddress.get_dtProp("ContactChangeDate", DateTime.MinValue) < oExchangeContact.LastModifiedTime)
                 return;
             }
             else
             {
               if (oDynObjAddress.get_dtProp("AddressChangeDate", DateTime.MinValue) < oExchangeContact.LastModifiedTime)
                 return;
             }
           }
           else
           {
             oExchangeContact = null;
           }
         }
         else
         {
           oExchangeContact = null;
         }

         if (oExchangeContact == null)
         {
           oExchangeContact = new Contact(oExchangeService);
           bNew = true;
         }

         // Chooses the mapping method. Rows with a contact use the contact mapper. An address
         // whose AddressAddrTitle equals sCompanyAddrTitle uses the company mapper. Every other
         // address uses the private mapper. The comparison is ordinal and case-sensitive, so a
         // title differing only in case goes to the private mapper.
         if (lContactID > 0)
           bFillAddressWithContact(oClientInfo, oDynObjAddress, oExchangeContact);
         else if (oDynObjAddress.get_sProp("AddressAddrTitle", "") == sCompanyAddrTitle)
           bFillCompanyAddress(oClientInfo, oDynObjAddress, oExchangeContact);
         else
           bFillPrivateAddress(oClientInfo, oDynObjAddress, oExchangeContact);

         // New contacts are saved into the Contacts folder. Existing ones are updated with
         // AlwaysOverwrite, so any Exchange-side change made after the Load above is overwritten.
         // Both paths then store the item's UniqueId with the current time for the contact or
         // address record.
         if (bNew)
         {
           oExchangeContact.Save(WellKnownFolderName.Contacts);
           if (lContactID > 0)
             ExchangeMethods.gUpdateExchangeItem(oClientInfo, lConnectionID, wfEnumEntities.Contacts, lContactID, 
               oExchangeContact.Id.UniqueId, DateTime.Now);
           else
             ExchangeMethods.gUpdateExchangeItem(oClientInfo, lConnectionID, wfEnumEntities.Addresses, lAddressID,
               oExchangeContact.Id.UniqueId, DateTime.Now);
         }
         else 
         {
           oExchangeContact.Update(ConflictResolutionMode.AlwaysOverwrite); 
           if (lContactID > 0)
             ExchangeMethods.gUpdateExchangeItem(oClientInfo, lConnectionID, wfEnumEntities.Contacts, lContactID, 
              oExchangeContact.Id.UniqueId, DateTime.Now);
           else
             ExchangeMethods.gUpdateExchangeItem(oClientInfo, lConnectionID, wfEnumEntities.Addresses, lAddressID, 
               oExchangeContact.Id.UniqueId, DateTime.Now);
         }
       }
       catch (Exception ex)
       {
         // A 401 is rethrown with its stack, so gSyncLocalItems stops the whole pass and
         // deactivates the connection. Every other error is logged regardless of any log setting,
         // and the caller continues with the next row.
         if (ex.InnerException is System.Net.WebException)
         {
           System.Net.WebException oWebException = (System.Net.WebException)ex.InnerException;
           if (oWebException.Response is System.Net.HttpWebResponse)
           {
             System.Net.HttpWebResponse oResponse = (System.Net.HttpWebResponse)oWebException.Response;
             System.Net.HttpStatusCode oStatusCode = oResponse.StatusCode;
             if (oStatusCode == System.Net.HttpStatusCode.Unauthorized)
             {
               //Keine Schreibberechtigung auf Exchangekonto 
               throw;
             }
           }
         }
         oClientInfo.LogSysEvent("Exchange Address gSyncLocalItem / Connection:"+lConnectionID+" / "+ ex.Message + " StackTrace: "+ex.StackTrace);
       }
     }

     /// <summary>
     /// Maps a private address. PhoneNr goes to HomePhone, PhoneNr2 to BusinessPhone, FaxNr to
     /// HomeFax and the mobile number to MobilePhone. DisplayName falls back to the matchcode when
     /// Name1 is empty, and CompanyName is not written.
     /// </summary>
     private static void bFillPrivateAddress(ClientInfo oClientInfo, DynamicObject oDynObjAddress, Contact oExchangeContact)
     {
       if (oDynObjAddress.get_sProp("AddressAddrTitle", "").Length > 0)
         oExchangeContact.SetExtendedProperty(oTitleProperty, oDynObjAddress.get_sProp("AddressAddrTitle", ""));

       oExchangeContact.DisplayName = oDynObjAddress.get_sProp("AddressName1", "");                        
       if (oExchangeContact.DisplayName.bIsNullOrEmpty())
         oExchangeContact.DisplayName = oDynObjAddress.get_sProp("AddressMatchcode", "");
       oExchangeContact.JobTitle = oDynObjAddress.get_sProp("AddressPositionDesc", "");
       oExchangeContact.Department = oDynObjAddress.get_sProp("AddressDepartmentDesc", "");

       oExchangeContact.FileAsMapping = FileAsMapping.DisplayName;

       // Empty values are written as null rather than "", which removes the entry from the
       // Exchange contact on update; the same pattern is used for every phone, e-mail and homepage
       // field in the mapping methods.
       oExchangeContact.PhoneNumbers[PhoneNumberKey.HomePhone] = 
         oDynObjAddress.get_sProp("AddressPhoneNr", "").bIsNullOrEmpty() ? null : oDynObjAddress.get_sProp("AddressPhoneNr", "");
       oExchangeContact.PhoneNumbers[PhoneNumberKey.BusinessPhone] = 
         oDynObjAddress.get_sProp("AddressPhoneNr2", "").bIsNullOrEmpty() ? null : oDynObjAddress.get_sProp("AddressPhoneNr2", "");
       oExchangeContact.PhoneNumbers[PhoneNumberKey.HomeFax] = 
         oDynObjAddress.get_sProp("AddressFaxNr", "").bIsNullOrEmpty() ? null : oDynObjAddress.get_sProp("AddressFaxNr", "");
       oExchangeContact.PhoneNumbers[PhoneNumberKey.MobilePhone] = 
         oDynObjAddress.get_sProp("AddressMobilePhone", "").bIsNullOrEmpty() ? null : oDynObjAddress.get_sProp("AddressMobilePhone", "");

       oExchangeContact.EmailAddresses[EmailAddressKey.EmailAddress1] = null;
       oExchangeContact.EmailAddresses[EmailAddressKey.EmailAddress1] = 
         oDynObjAddress.get_sProp("AddressEmail", "").bIsNullOrEmpty() ? null : new EmailAddress(oDynObjAddress.get_sProp("AddressEmail", ""));
       oExchangeContact.BusinessHomePage = oDynObjAddress.get_sProp("AddressHomepage", "").bIsNullOrEmpty() ? null : oDynObjAddress.get_sProp("AddressHomepage", "");

       // Both the Home and Business slots are cleared first, so a contact whose title moved it
       // between the company and private mappers keeps no stale address in the other slot.
       oExchangeContact.PhysicalAddresses[PhysicalAddressKey.Home] = null;
       oExchangeContact.PhysicalAddresses[PhysicalAddressKey.Business] = null;
       // An address entry is written only when street or city is present. Example: empty street
       // with a city creates an entry with an empty Street; a postal code alone creates none.
       if (oDynObjAddress.get_sProp("AddressStreet", "").Length > 0 || 
         oDynObjAddress.get_sProp("AddressCity", "").Length > 0)
       {
         PhysicalAddressEntry oPhysAddressEntry = new PhysicalAddressEntry();

         oPhysAddressEntry.Street = oDynObjAddress.get_sProp("AddressStreet", "");
         oPhysAddressEntry.City = oDynObjAddress.get_sProp("AddressCity", "");
         oPhysAddressEntry.PostalCode = oDynObjAddress.get_sProp("AddressPostalCode", "");
         oPhysAddressEntry.State = "";
         // Country ids are turned into display names through sGetCountryName, which falls back to
         // "Schweiz".
         oPhysAddressEntry.CountryOrRegion = sGetCountryName(oClientInfo, oDynObjAddress.get_sProp("AddressCountry", ""));

         oExchangeContact.PhysicalAddresses[PhysicalAddressKey.Home] = oPhysAddressEntry;
       }

       oExchangeContact.Body = new MessageBody();
       // Line breaks in the memo are replaced by the literal text <br> while the body type stays
       // Text; the company and contact mappers keep the memo unchanged.
       oExchangeContact.Body.Text = oDynObjAddress.get_sProp("AddressMemoText", "").Replace(StringFunctions.vbCrLf(), "<br>");
       oExchangeContact.Body.BodyType = BodyType.Text;

     }
     /// <summary>
     /// Maps a company address. Name1 becomes both DisplayName and CompanyName, but only
     /// DisplayName falls back to the matchcode. Phones go to BusinessPhone, BusinessPhone2,
     /// BusinessFax and MobilePhone. The postal address fills the Business slot, and no title
     /// property is written.
     /// </summary>
     private static void bFillCompanyAddress(ClientInfo oClientInfo, DynamicObject oDynObjAddress, Contact oExchangeContact)
     {
       oExchangeContact.DisplayName = oDynObjAddress.get_sProp("AddressName1", "");                        
       if (oExchangeContact.DisplayName.bIsNullOrEmpty())
         oExchangeContact.DisplayName = oDynObjAddress.get_sProp("AddressMatchcode", "");

       oExchangeContact.CompanyName = oDynObjAddress.get_sProp("AddressName1", "");
       oExchangeContact.JobTitle = oDynObjAddress.get_sProp("AddressPositionDesc", "");
       oExchangeContact.Department = oDynObjAddress.get_sProp("AddressDepartmentDesc", "");

       oExchangeContact.FileAsMapping = FileAsMapping.DisplayName;

       oExchangeContact.PhoneNumbers[PhoneNumberKey.BusinessPhone] = 
         oDynObjAddress.get_sProp("AddressPhoneNr", "").bIsNullOrEmpty() ? null : oDynObjAddress.get_sProp("AddressPhoneNr", "");
       oExchangeContact.PhoneNumbers[PhoneNumberKey.BusinessPhone2] = 
         oDynObjAddress.get_sProp("AddressPhoneNr2", "").bIsNullOrEmpty() ? null : oDynObjAddress.get_sProp("AddressPhoneNr2", "");
       oExchangeContact.PhoneNumbers[PhoneNumberKey.BusinessFax] = 
         oDynObjAddress.get_sProp("AddressFaxNr", "").bIsNullOrEmpty() ? null : oDynObjAddress.get_sProp("AddressFaxNr", "");
       oExchangeContact.PhoneNumbers[PhoneNumberKey.MobilePhone] = 
         oDynObjAddress.get_sProp("AddressMobilePhone", "").bIsNullOrEmpty() ? null : oDynObjAddress.get_sProp("AddressMobilePhone", "");

       oExchangeContact.EmailAddresses[EmailAddressKey.EmailAddress1] = null;
       oExchangeContact.EmailAddresses[EmailAddressKey.EmailAddress1] = 
         oDynObjAddress.get_sProp("AddressEmail", "").bIsNullOrEmpty() ? null : new EmailAddress(oDynObjAddress.get_sProp("AddressEmail", ""));
       oExchangeContact.BusinessHomePage = oDynObjAddress.get_sProp("AddressHomepage", "").bIsNullOrEmpty() ? null : oDynObjAddress.get_sProp("AddressHomepage", "");

       oExchangeContact.PhysicalAddresses[PhysicalAddressKey.Home] = null;
       oExchangeContact.PhysicalAddresses[PhysicalAddressKey.Business] = null;
       if (oDynObjAddress.get_sProp("AddressStreet", "").Length > 0 || 
         oDynObjAddress.get_sProp("AddressCity", "").Length > 0)
       {
         PhysicalAddressEntry oPhysAddressEntry = new PhysicalAddressEntry();

         oPhysAddressEntry.Street = oDynObjAddress.get_sProp("AddressStreet", "");
         oPhysAddressEntry.City = oDynObjAddress.get_sProp("AddressCity", "");
         oPhysAddressEntry.PostalCode = oDynObjAddress.get_sProp("AddressPostalCode", "");
         oPhysAddressEntry.State = "";
         oPhysAddressEntry.CountryOrRegion = sGetCountryName(oClientInfo, oDynObjAddress.get_sProp("AddressCountry", ""));

         oExchangeContact.PhysicalAddresses[PhysicalAddressKey.Business] = oPhysAddressEntry;
       }

       oExchangeContact.Body = new MessageBody();
       oExchangeContact.Body.Text = oDynObjAddress.get_sProp("AddressMemoText", "");
       oExchangeContact.Body.BodyType = BodyType.Text;
     }
     /// <summary>
     /// Maps a contact row, which carries its company's address columns alongside the person's own
     /// columns. The company address goes to the Business slot, the company phone to BusinessPhone2
     /// and the company fax to BusinessFax. The contact's own business address goes to the Other
     /// slot and the private address to Home. All three slots are cleared first, so a removed
     /// address disappears from Exchange.
     /// </summary>
     private static void bFillAddressWithContact(ClientInfo oClientInfo, DynamicObject oDynObjAddress, Contact oExchangeContact)
     {
       oExchangeContact.PhysicalAddresses[PhysicalAddressKey.Home] = null;
       oExchangeContact.PhysicalAddresses[PhysicalAddressKey.Business] = null;
       oExchangeContact.PhysicalAddresses[PhysicalAddressKey.Other] = null;
       // CompanyName falls back to AddressMatchcode when Name1 is empty, mirroring the DisplayName
       // fallback of the address mappers.
       oExchangeContact.CompanyName = oDynObjAddress.get_sProp("AddressName1", "");
       if (oExchangeContact.CompanyName.bIsNullOrEmpty())
         oExchangeContact.CompanyName = oDynObjAddress.get_sProp("AddressMatchcode", "");
       if (oDynObjAddress.get_sProp("AddressStreet", "").Length > 0 || 
         oDynObjAddress.get_sProp("AddressCity", "").Length > 0)
       {
         PhysicalAddressEntry oAddrAddressEntry = new PhysicalAddressEntry();

         oAddrAddressEntry.Street = oDynObjAddress.get_sProp("AddressStreet", "");
         oAddrAddressEntry.City = oDynObjAddress.get_sProp("AddressCity", "");
         oAddrAddressEntry.PostalCode = oDynObjAddress.get_sProp("AddressPostalCode", "");
         oAddrAddressEntry.State = "";
         oAddrAddressEntry.CountryOrRegion = sGetCountryName(oClientInfo, oDynObjAddress.get_sProp("AddressCountry", ""));

         oExchangeContact.PhysicalAddresses[PhysicalAddressKey.Business] = oAddrAddressEntry;
       }

       oExchangeContact.BusinessHomePage = oDynObjAddress.get_sProp("AddressHomepage", "").bIsNullOrEmpty() ? null : oDynObjAddress.get_sProp("AddressHomepage", "");
       oExchangeContact.PhoneNumbers[PhoneNumberKey.BusinessPhone2] = 
         oDynObjAddress.get_sProp("AddressPhoneNr", "").bIsNullOrEmpty() ? null : oDynObjAddress.get_sProp("AddressPhoneNr", "");
       oExchangeContact.PhoneNumbers[PhoneNumberKey.BusinessFax] = 
         oDynObjAddress.get_sProp("AddressFaxNr", "").bIsNullOrEmpty() ? null : oDynObjAddress.get_sProp("AddressFaxNr", "");

       if (oDynObjAddress.get_sProp("ContactAddrTitle", "").Length > 0)
         oExchangeContact.SetExtendedProperty(oTitleProperty, oDynObjAddress.get_sProp("ContactAddrTitle", ""));

       // Subject and DisplayName both come from ContactMatchcode, while FileAs is built by
       // Exchange from company, surname and given name.
       oExchangeContact.Subject = oDynObjAddress.get_sProp("ContactMatchcode", "");
       oExchangeContact.DisplayName = oDynObjAddress.get_sProp("ContactMatchcode", "");
       oExchangeContact.Surname = oDynObjAddress.get_sProp("ContactLastName", "");
       oExchangeContact.GivenName = oDynObjAddress.get_sProp("ContactFirstName", "");
       oExchangeContact.JobTitle = oDynObjAddress.get_sProp("ContactPositionDesc", "");
       oExchangeContact.Department = oDynObjAddress.get_sProp("ContactDepartmentDesc", "");
       // Birthday is set only when the text is non-empty and parses as a date; anything else
       // writes null, which clears a birthday stored earlier.
       if (oDynObjAddress.get_sProp("ContactBirthDate", "").Length>0 && DataTypeFunctions.IsDate(oDynObjAddress.get_sProp("ContactBirthDate", "")))
         oExchangeContact.Birthday = oDynObjAddress.get_dtProp("ContactBirthDate", DateTime.MinValue);
       else
        oExchangeContact.Birthday=null;

       oExchangeContact.FileAsMapping = FileAsMapping.CompanyLastSpaceFirst;

       // Contact phones: business to BusinessPhone, private to HomePhone, mobile to MobilePhone,
       // private mobile to HomePhone2, private fax to HomeFax and business fax to OtherFax.
       oExchangeContact.PhoneNumbers[PhoneNumberKey.BusinessPhone] = 
         oDynObjAddress.get_sProp("ContactPhoneNr", "").bIsNullOrEmpty() ? null : oDynObjAddress.get_sProp("ContactPhoneNr", "");
       oExchangeContact.PhoneNumbers[PhoneNumberKey.HomePhone] = 
         oDynObjAddress.get_sProp("ContactPhoneNrPrivate", "").bIsNullOrEmpty() ? null : oDynObjAddress.get_sProp("ContactPhoneNrPrivate", "");
       oExchangeContact.PhoneNumbers[PhoneNumberKey.MobilePhone] = 
         oDynObjAddress.get_sProp("ContactMobilePhone", "").bIsNullOrEmpty() ? null : oDynObjAddress.get_sProp("ContactMobilePhone", "");
       oExchangeContact.PhoneNumbers[PhoneNumberKey.HomePhone2] = 
         oDynObjAddress.get_sProp("ContactMobilePhonePrivate", "").bIsNullOrEmpty() ? null : oDynObjAddress.get_sProp("ContactMobilePhonePrivate", "");
       oExchangeContact.PhoneNumbers[PhoneNumberKey.HomeFax] = 
         oDynObjAddress.get_sProp("ContactFaxNrPrivate", "").bIsNullOrEmpty() ? null : oDynObjAddress.get_sProp("ContactFaxNrPrivate", "");
       oExchangeContact.PhoneNumbers[PhoneNumberKey.OtherFax] = 
         oDynObjAddress.get_sProp("ContactFaxNr", "").bIsNullOrEmpty() ? null : oDynObjAddress.get_sProp("ContactFaxNr", "");

       // EmailAddress1 holds the business e-mail and EmailAddress2 the private one; each is
       // written as null when the local value is empty.
       oExchangeContact.EmailAddresses[EmailAddressKey.EmailAddress1] = null;
       oExchangeContact.EmailAddresses[EmailAddressKey.EmailAddress1] = 
         oDynObjAddress.get_sProp("ContactEmail", "").bIsNullOrEmpty() ? null : new EmailAddress(oDynObjAddress.get_sProp("ContactEmail", ""));
       oExchangeContact.EmailAddresses[EmailAddressKey.EmailAddress2] = null;
       oExchangeContact.EmailAddresses[EmailAddressKey.EmailAddress2] = 
         oDynObjAddress.get_sProp("ContactEMailPrivate", "").bIsNullOrEmpty() ? null : new EmailAddress(oDynObjAddress.get_sProp("ContactEMailPrivate", ""));

       // The contact's own business address is written to the Other slot because the Business slot
       // already holds the company address set above.
       if (oDynObjAddress.get_sProp("ContactStreet", "").Length > 0 || 
         oDynObjAddress.get_sProp("ContactCity", "").Length > 0)
       {
         PhysicalAddressEntry oPhysAddressEntry = new PhysicalAddressEntry();

         oPhysAddressEntry.Street = oDynObjAddress.get_sProp("ContactStreet", "");
         oPhysAddressEntry.City = oDynObjAddress.get_sProp("ContactCity", "");
         oPhysAddressEntry.PostalCode = oDynObjAddress.get_sProp("ContactPostalCode", "");
         oPhysAddressEntry.State = "";
         oPhysAddressEntry.CountryOrRegion = sGetCountryName(oClientInfo, oDynObjAddress.get_sProp("ContactCountry", ""));

         oExchangeContact.PhysicalAddresses[PhysicalAddressKey.Other] = oPhysAddressEntry;
       }
       if (oDynObjAddress.get_sProp("ContactPrivateStreet", "").Length > 0 || 
         oDynObjAddress.get_sProp("ContactPrivateCity", "").Length > 0)
       {
         PhysicalAddressEntry oPhysAddressEntry = new PhysicalAddressEntry();

         oPhysAddressEntry.Street = oDynObjAddress.get_sProp("ContactPrivateStreet", "");
         oPhysAddressEntry.City = oDynObjAddress.get_sProp("ContactPrivateCity", "");
         oPhysAddressEntry.PostalCode = oDynObjAddress.get_sProp("ContactPrivatePostalCode", "");
         oPhysAddressEntry.State = "";
         oPhysAddressEntry.CountryOrRegion = sGetCountryName(oClientInfo, oDynObjAddress.get_sProp("ContactPrivateCountry", ""));

         oExchangeContact.PhysicalAddresses[PhysicalAddressKey.Home] = oPhysAddressEntry;
       }

       oExchangeContact.Body = new MessageBody();
       oExchangeContact.Body.Text = oDynObjAddress.get_sProp("ContactMemoText", "");
       oExchangeContact.Body.BodyType = BodyType.Text;
     }
     #endregion public static void gSyncLocalItem()

     #region public static void gDeleteLocalPendingItems()
     /// <summary>
     /// Works through the delete queue of one connection, limited to Address and Contact entries.
     /// The Entity column is read but not passed on, since deletion only needs the Exchange item
     /// id. gDeleteLocalPendingItem catches its own errors, so the catch here covers only the query
     /// and cursor.
     /// </summary>
     public static void gDeleteLocalPendingItems(ClientInfo oClientInfo, 
       int               lConnectionID,
       ExchangeService   oExchangeService,
       bool              bLogInfo)
     {
       try
       {
         Recordset rsPendingDelete = DataMethods.grsGetDBRecordset(oClientInfo,
            "PendingDeleteItemID,DeletedExchangeItemID,Entity",
            "TdExchangePendingDeletes",
            "(Entity='Address' or Entity='Contact') AND ExchangeConnectionID=" + lConnectionID, "", "");

         while (!rsPendingDelete.EOF)
         {
           gDeleteLocalPendingItem(oClientInfo, lConnectionID, oExchangeService,
             rsPendingDelete.get_Item("PendingDeleteItemID").lValue, rsPendingDelete.get_Item("DeletedExchangeItemID").sValue,
              bLogInfo);
           rsPendingDelete.MoveNext();
         }
       }
       catch (Exception ex)
       {
         if (bLogInfo)
           oClientInfo.LogSysEvent("Exchange Address gDeleteLocalPendingItems:" + ex.Message + " StackTrace: " + ex.StackTrace);
       }
     }
     #endregion public static void gDeleteLocalPendingItems()

     #region public static void gDeleteLocalPendingItem()
     /// <summary>
     /// Soft-deletes one queued Exchange contact and then removes its queue row. If the item no
     /// longer exists in the Contacts folder, the queue row is still removed. If the search or the
     /// delete throws, the queue row stays and the item is retried on the next pass.
     /// </summary>
     public static void gDeleteLocalPendingItem(ClientInfo oClientInfo, 
       int               lConnectionID,
       ExchangeService   oExchangeService,
       int               lPendingDeleteItemID,
       string            sDeletedExchangeItemID,
       bool              bLogInfo)
     {
       try
       {
         SearchFilter sf = new SearchFilter.IsEqualTo(ItemSchema.Id, sDeletedExchangeItemID); 
         FindItemsResults<Item> fiResults = oExchangeService.FindItems(WellKnownFolderName.Contacts, sf,
           new ItemView(10));
         if (fiResults.TotalCount > 0)
         {
           Contact oExchangeContact = (Contact)fiResults.Items[0];
           oExchangeContact.Load();
           // SoftDelete moves the item to the mailbox's recoverable items rather than purging it.
           oExchangeContact.Delete(DeleteMode.SoftDelete);
         }
         DataMethods2.glDBDelete(oClientInfo, "TdExchangePendingDeletes", 
             "PendingDeleteItemID=" + lPendingDeleteItemID + " AND ExchangeConnectionID=" + lConnectionID);
       }
       catch (Exception ex)
       {
         if (bLogInfo)
           oClientInfo.LogSysEvent("Exchange Address gDeleteLocalPendingItem:" + ex.Message + " StackTrace: " + ex.StackTrace);
       }

       return;
     }
     #endregion public static void gDeleteLocalPendingItem()

     #region public static bool gbDeleteAllLocalAddresses()
     /// <summary>
     /// Removes the addresses imported from one connection. An id of 0 or less does nothing and
     /// returns true. Errors are added to oClientInfo.oErrors and return false; deletions or
     /// deactivations already done before the error remain.
     /// </summary>
     public static bool gbDeleteAllLocalAddresses(ClientInfo oClientInfo, int lExchangeConnectionID)
     {
       if (lExchangeConnectionID > 0)
       {
         try
         {
           string sUserInitials = DataMethods.gsGetDBValue(oClientInfo, "OwnerUserInitial", 
             "TdExchangeConnections", "ExchangeConnectionID=" + lExchangeConnectionID, "");
           Recordset rsImported = DataMethods.grsGetDBRecordset(oClientInfo, "AddressID", "tdAddresses",
             "ImportedFromExchangeConnectionID=" + lExchangeConnectionID, "", "");

           while (!rsImported.EOF)
           {
             string sErrorMessage="";
             // An address the entity layer refuses to delete is deactivated instead: first all its
             // contacts, then the address itself. ChangeDate is set to now and ChangeUser to the
             // connection owner.
             if (!dorrador.Sys.Main.EntitiesT.gbDeleteEntity(oClientInfo, "Addresses", rsImported.get_Item("AddressID").lValue, ref sErrorMessage))
             {
               // The fresh ChangeDate satisfies the change-date filter of gSyncLocalItems; when
               // the view returns these inactive rows, gSyncLocalItem queues their Exchange items
               // for deletion.
               DataMethods2.glDBUpdate(oClientInfo, "tdContacts", "Inactive=-1,ChangeDate=" + System.DateTime.Now.gsDateTime2Sql() + ",ChangeUser=" + sUserInitials.gsStr2Sql(), "AddressID=" + rsImported.get_Item("AddressID").lValue);
               DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", "Inactive=-1,ChangeDate=" + System.DateTime.Now.gsDateTime2Sql() + ",ChangeUser=" + sUserInitials.gsStr2Sql(), "AddressID=" + rsImported.get_Item("AddressID").lValue);
             }
             rsImported.MoveNext();
           }
           // Clears LastSyncDate and SyncState on the connection and LastSyncDate on its record
           // items with EntityID 6600.
           DataMethods2.glDBUpdate(oClientInfo, "TdExchangeConnections", "LastSyncDate=NULL,SyncState=NULL",
             "ExchangeConnectionID=" + lExchangeConnectionID);
           DataMethods2.glDBUpdate(oClientInfo, "TdExchangeRecordItems", "LastSyncDate=NULL",
             "ExchangeConnectionID=" + lExchangeConnectionID + " AND EntityID=" + 6600);
         }
         catch (Exception ex)
         {
           oClientInfo.oErrors.bAdd("Fehler beim Löschen der Adressen:" + ex.Message);
           return false;
         }
       }
       return true;
     }

     #endregion public static bool gbDeleteAllLocalAddresses()

     #region public static void gbMarkForDeletingAddress()
     /// <summary>
     /// Queues the Exchange items of one address for deletion. It selects record items with
     /// EntityID 1000, RecordID=lAddressID and a non-empty ExchangeItemID. With initials given, the
     /// search is limited to connections owned by that user; empty initials cover every connection.
     /// </summary>
     public static void gbMarkForDeletingAddress(ClientInfo oClientInfo, int lAddressID, string sUserInitials)
     {

       string sClause = "";
       if (sUserInitials.Length > 0)
         sClause = sClause.gsClauseAnd("ExchangeConnectionID in (SELECT ExchangeConnectionID FROM TdExchangeConnections WHERE OwnerUserInitial="+sUserInitials.gs2Sql()+" )");
       sClause = sClause.gsClauseAnd("isNull(ExchangeItemID,'')<>''");
       sClause = sClause.gsClauseAnd("EntityID=" + 1000);
       sClause = sClause.gsClauseAnd("RecordID=" + lAddressID);

       Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, 
         "ExchangeItemID,ExchangeConnectionID", "TdExchangeRecordItems",
         sClause,"","");

       while (!rs.EOF)
       {
         // Inserts only when no queue row for the same item id, entity and connection exists, so
         // repeated marking leaves exactly one row per item and connection.
         if (!DataMethods.gbDBExists(oClientInfo,
           "PendingDeleteItemID",
           "TdExchangePendingDeletes",
           "DeletedExchangeItemID=" + rs.get_Item("ExchangeItemID").sValue.gsStr2Sql() + 
            "  COLLATE Latin1_General_CS_AS " + // halt Groß- und Kleinschreibung beachten. Die Datenbank verwendet das Kollationsmuster Latin1_General_CI_AS CI=Case Insensitive
            " AND Entity='Address' " +
            " AND ExchangeConnectionID=" + rs.get_Item("ExchangeConnectionID").lValue))
         {
           int lNewPendingDelID = dorrador.Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "TdExchangePendingDeletes");

           DataMethods2.glDBExecute(oClientInfo, "INSERT INTO TdExchangePendingDeletes " +
             "(PendingDeleteItemID,DeletedExchangeItemID,Entity,ExchangeConnectionID) " +
             " VALUES (" + lNewPendingDelID + "," + rs.get_Item("ExchangeItemID").sValue.gsStr2Sql() + ",'Address'," + rs.get_Item("ExchangeConnectionID").lValue + ")");
         }
         rs.MoveNext();
       }
       // Only when initials are given, the address's contacts are queued as well, except those the
       // user still marks with IsMyFavorite=-1, which keep their Exchange items. With empty
       // initials, as passed from gSyncLocalItem, contacts are not touched.
       Recordset rsContact = null;
       if (sUserInitials.Length > 0)
       {
         rsContact = DataMethods.grsGetDBRecordset(oClientInfo,
           "ContactID",
            "tdContacts",
           "Addressid=" + lAddressID + " AND Contactid NOT IN (SELECT ContactID FROM  tdContactUserSettings WHERE UserInitials=" + sUserInitials.gs2Sql() + " AND IsMyFavorite=-1)",
           "","");
         while (!rsContact.EOF)
         {
           gbMarkForDeletingContact(oClientInfo, rsContact.get_Item("ContactID").lValue,sUserInitials);
           rsContact.MoveNext();
         }
       }
     }
     #endregion public static void gbMarkForDeletingAddress()

     #region public static void gbUnmarkForDeletingAddress()
     /// <summary>
     /// Reverses gbMarkForDeletingAddress by deleting the queue rows for this address's items, with
     /// the same connection scoping. Contact rows queued by the mark's cascade are left in the
     /// queue.
     /// </summary>
     public static void gbUnmarkForDeletingAddress(ClientInfo oClientInfo, int lAddressID, string sUserInitials)
     {
       string sClause = "";
       if (sUserInitials.Length > 0)
         sClause = sClause.gsClauseAnd("ExchangeConnectionID in (SELECT ExchangeConnectionID FROM TdExchangeConnections WHERE OwnerUserInitial="+sUserInitials.gs2Sql()+" )");
       sClause = sClause.gsClauseAnd("isNull(ExchangeItemID,'')<>''");
       sClause = sClause.gsClauseAnd("EntityID=" + 1000);
       sClause = sClause.gsClauseAnd("RecordID=" + lAddressID);

       Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, 
         "ExchangeItemID,ExchangeConnectionID", 
         "TdExchangeRecordItems",
         sClause,
         "","");

       while (!rs.EOF)
       {
         // The collation makes the item id match exactly, so only the queue row for this exact id
         // is removed.
         DataMethods2.glDBDelete(oClientInfo, "TdExchangePendingDeletes",
           "DeletedExchangeItemID=" + rs.get_Item("ExchangeItemID").sValue.gsStr2Sql() + 
              "  COLLATE Latin1_General_CS_AS " + // halt Groß- und Kleinschreibung beachten. Die Datenbank verwendet das Kollationsmuster Latin1_General_CI_AS CI=Case Insensitive
            " AND Entity='Address' " +
            " AND ExchangeConnectionID=" + rs.get_Item("ExchangeConnectionID").lValue);
         rs.MoveNext();
       }
     }
     #endregion public static void gbUnmarkForDeletingAddress()
     #region public static void gbMarkForDeletingContact()
     /// <summary>
     /// Contact counterpart of gbMarkForDeletingAddress. It uses EntityID 1050 and Entity
     /// 'Contact', has the same duplicate check, and does not cascade.
     /// </summary>
     public static void gbMarkForDeletingContact(ClientInfo oClientInfo, int lContactID, string sUserInitials)
     {
       string sClause = "";
       if (sUserInitials.Length > 0)
         sClause = sClause.gsClauseAnd("ExchangeConnectionID in (SELECT ExchangeConnectionID FROM TdExchangeConnections WHERE OwnerUserInitial=" + sUserInitials.gs2Sql() + " )");
       sClause = sClause.gsClauseAnd("isNull(ExchangeItemID,'')<>''");
       sClause = sClause.gsClauseAnd("EntityID=" + 1050);
       sClause = sClause.gsClauseAnd("RecordID=" + lContactID);

       Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo,
         "ExchangeItemID,ExchangeConnectionID", "TdExchangeRecordItems",
         sClause,"","");

       while (!rs.EOF)
       {
         if (!DataMethods.gbDBExists(oClientInfo,
           "PendingDeleteItemID",
           "TdExchangePendingDeletes",
           "DeletedExchangeItemID=" + rs.get_Item("ExchangeItemID").sValue.gsStr2Sql() +
              "  COLLATE Latin1_General_CS_AS " + // halt Groß- und Kleinschreibung beachten. Die Datenbank verwendet das Kollationsmuster Latin1_General_CI_AS CI=Case Insensitive
            " AND Entity='Contact' " +
            " AND ExchangeConnectionID=" + rs.get_Item("ExchangeConnectionID").lValue))
         {
           int lNewPendingDelID = dorrador.Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "TdExchangePendingDeletes");

           DataMethods2.glDBExecute(oClientInfo, "INSERT INTO TdExchangePendingDeletes " +
             "(PendingDeleteItemID,DeletedExchangeItemID,Entity,ExchangeConnectionID) " +
             " VALUES (" + lNewPendingDelID + "," + rs.get_Item("ExchangeItemID").sValue.gsStr2Sql() + ",'Contact'," + rs.get_Item("ExchangeConnectionID").lValue + ")");
         }
         rs.MoveNext();
       }
     }
     #endregion public static void gbMarkForDeletingContact()
     #region public static void gbUnmarkForDeletingContact()
     /// <summary>
     /// Contact counterpart of gbUnmarkForDeletingAddress; it removes the 'Contact' queue rows for
     /// this contact's items.
     /// </summary>
     public static void gbUnmarkForDeletingContact(ClientInfo oClientInfo, int lContactID, string sUserInitials)
     {

       string sClause = "";
       if (sUserInitials.Length > 0)
         sClause = sClause.gsClauseAnd("ExchangeConnectionID in (SELECT ExchangeConnectionID FROM TdExchangeConnections WHERE OwnerUserInitial=" + sUserInitials.gs2Sql() + " )");
       sClause = sClause.gsClauseAnd("isNull(ExchangeItemID,'')<>''");
       sClause = sClause.gsClauseAnd("EntityID=" + 1050);
       sClause = sClause.gsClauseAnd("RecordID=" + lContactID);

       Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, 
         "ExchangeItemID,ExchangeConnectionID", 
         "TdExchangeRecordItems",
         sClause,  "", "");

       while (!rs.EOF)
       {
         DataMethods2.glDBDelete(oClientInfo, "TdExchangePendingDeletes",
           "DeletedExchangeItemID=" + rs.get_Item("ExchangeItemID").sValue.gsStr2Sql() + 
              "  COLLATE Latin1_General_CS_AS " + // halt Groß- und Kleinschreibung beachten. Die Datenbank verwendet das Kollationsmuster Latin1_General_CI_AS CI=Case Insensitive
            " AND Entity='Contact' " +
            " AND ExchangeConnectionID=" + rs.get_Item("ExchangeConnectionID").lValue);
         rs.MoveNext();
       }
     }
     #endregion public static void gbUnmarkForDeletingContact()
     #region Country
     /// <summary>
     /// Looks up CountryDesc in tdCountries by CountryID. An empty id or one with no match returns
     /// "Schweiz". Example: an address with no country gets "Schweiz" as CountryOrRegion. Each call
     /// is a separate database lookup, up to three per contact row.
     /// </summary>
     private static string sGetCountryName(ClientInfo oClientInfo, string sCountryID)
     {
       string sCountryDesc = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CountryDesc", "tdCountries", "CountryID=" + sCountryID.gsStr2Sql(), "");
       if (sCountryDesc.bIsNullOrEmpty())
         sCountryDesc = "Schweiz";
       return sCountryDesc;
     }
     #endregion Country
  }
  #endregion public class FromLocalAddressMethods
}
