/*
 * Manages Exchange Web Services connections and the database records that back an Exchange sync.
 * General properties choose the EWS version and server URL. An ExchangeUserData object is filled
 * from them and from login details, then handed to Service to get an ExchangeService. Connection
 * tests, calendar folder catalogs in TdExchangeFolders, wizard-driven connection records in
 * TdExchangeConnections and per-record item mappings in TdExchangeRecordItems all go through that
 * object and the shared password-encryption key. Most public methods report failure through
 * oClientInfo.oErrors or the system event log and return false or null rather than throwing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Microsoft.Exchange.WebServices.Data;
using System.Net;
using dorrador.Sys.Xml;
using System.Security;


namespace dorrador.BusinessTasks.Base.ExchangeConnector
{
    public class ExchangeMethods
    {
        /// <summary>
        /// Key shared by gsEncryptPwd and gsDecryptPwd, so any password stored with the marker
        /// prefix can only be read back with the same key; changing it makes existing stored
        /// passwords undecryptable.
        /// </summary>
        private const string sKey = "<encryption-key>";

        /// <summary>
        /// These three flags pass false as the fallback value to gbGetGeneralProperty, so sync
        /// direction counts as fixed unless the property is set.
        /// </summary>
        public static Boolean gbChangeableAddressSyncDirection(ClientInfo oClientInfo)
        {
            return GeneralProperties.gbGetGeneralProperty(oClientInfo, "ChangeableAddressSyncDirection", false);
        }
        public static Boolean gbChangeableCalendarSyncDirection(ClientInfo oClientInfo)
        {
            return GeneralProperties.gbGetGeneralProperty(oClientInfo, "ChangeableCalendarSyncDirection", false);
        }
        public static Boolean gbChangeableTaskSyncDirection(ClientInfo oClientInfo)
        {
            return GeneralProperties.gbGetGeneralProperty(oClientInfo, "ChangeableTaskSyncDirection", false);
        }
        /// <summary>
        /// Empty string is the fallback, which callers test with Length &gt; 0 to decide whether to
        /// set an explicit server Uri.
        /// </summary>
        public static string gsGetExchangeURL(ClientInfo oClientInfo)
        {
            return GeneralProperties.gsGetGeneralProperty(oClientInfo, "ExchangeURL", "");
        }
        /// <summary>
        /// Counts only active connections (InActive=0) of this SyncDataType; the Calendar and Task
        /// checks below differ only in that filter.
        /// </summary>
        public static Boolean gbHasAddressConnections(ClientInfo oClientInfo)
        {
            return DataMethods.gbDBExists(oClientInfo, "ExchangeConnectionID", "TdExchangeConnections", "SyncDataType='Addresses' and InActive=0");
        }
        public static Boolean gbHasCalendarConnections(ClientInfo oClientInfo)
        {
            return DataMethods.gbDBExists(oClientInfo, "ExchangeConnectionID", "TdExchangeConnections", "SyncDataType='Calendar' and InActive=0");
        }
        public static Boolean gbHasTaskConnections(ClientInfo oClientInfo)
        {
            return DataMethods.gbDBExists(oClientInfo, "ExchangeConnectionID", "TdExchangeConnections", "SyncDataType='Task' and InActive=0");
        }

        /// <summary>
        /// Upserts the mapping between a local record and its Exchange item, keyed by connection,
        /// entity and record. Example: connection 5, record 120: if a row exists its ExchangeItemID
        /// and LastSyncDate are overwritten; otherwise a new row is inserted.
        /// </summary>
        public static void gUpdateExchangeItem(ClientInfo oClientInfo, Int32 lConnectionID, wfEnumEntities oEntity, Int32 lRecordID, String sExchangeItemID, DateTime dtLastSyncDate)
        {
            Int32 lRecItemID = DataMethods.glGetDBValue(oClientInfo, "ExchangeRecordItemID", "TdExchangeRecordItems", "ExchangeConnectionID=" + lConnectionID + " AND EntityID=" + (Int32)oEntity + " AND RecordID=" + lRecordID);
            // Any lookup result not greater than zero takes the insert path.
            if (lRecItemID > 0)
            {
                DataMethods2.glDBUpdate(oClientInfo, "TdExchangeRecordItems", "ExchangeItemID=" + DataTools.gsStr2Sql(sExchangeItemID) + ",LastSyncDate=" + DataTools.gsDateTime2Sql(dtLastSyncDate), "ExchangeRecordItemID=" + lRecItemID);
            }
            else
            {
                // The new key comes from the RecordID counter for this table, not from the
                // database, so it must be fetched before the INSERT.
                lRecItemID = RecordID.glGetNextRecordID(oClientInfo, "TdExchangeRecordItems");
                DataMethods2.glDBExecute(oClientInfo, "INSERT INTO TdExchangeRecordItems (ExchangeRecordItemID,ExchangeConnectionID,EntityID,RecordID,ExchangeItemID,LastSyncDate)" +
                    "VALUES (" + lRecItemID + "," + lConnectionID + "," + (Int32)oEntity + "," + lRecordID + "," + DataTools.gsStr2Sql(sExchangeItemID) + "," + DataTools.gsDateTime2Sql(dtLastSyncDate) + ")");
            }

        }
        /// <summary>
        /// Returns null instead of throwing, so every caller must check for null.
        /// oUserData.sPassword must be set beforehand because it is turned into the SecureString
        /// here.
        /// </summary>
        public static ExchangeService goGetExchangeService(ClientInfo oClientInfo, ref ExchangeUserData oUserData)
        {
            try
            {
                // NetworkCredential is used only to convert the plain password into a SecureString
                // stored on oUserData for the connect call.
                oUserData.oPassword = new NetworkCredential("", oUserData.sPassword).SecurePassword;
                ITraceListener oTraceListener = null;
                // EWS request tracing to a text file is switched on only by the LogExchangeAPI
                // general property; otherwise a null listener is passed.
                if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "LogExchangeAPI", false))
                    oTraceListener = new TextFileTraceListener();
                return Service.oConnectToService(oUserData, oTraceListener);
            }
            catch (Exception oException)
            {
                // The system event is written only when bLogInfo is set, but the error is always
                // added to oClientInfo.oErrors.
                if (oUserData.bLogInfo) oClientInfo.LogSysEvent("goGetExchangeService: " + oUserData.lExchangeConnectionID + " / " + oUserData.sEmailAddress + " / " + oException.Message);
                oClientInfo.oErrors.bAdd("goGetExchangeService: " + oUserData.lExchangeConnectionID + " / " + oUserData.sEmailAddress + " / " + oException.Message);
            }
            return null;
        }

        /// <summary>
        /// Tests credentials by connecting and listing the calendar's direct subfolders.
        /// sExchangeURL is both input and output: an empty value leaves oExchangeURL unset on the
        /// user data, and on success it receives the URL held by the user data.
        /// </summary>
        public static Boolean gbCheckExchangeConnection(ClientInfo oClientInfo, String sMailaddress, String sLoginname, String sLoginPassword, ref String sExchangeURL)
        {
            ExchangeVersion oEWSVersion = goGetEWSVersion(oClientInfo);
            ExchangeUserData oUserData = new ExchangeUserData(oEWSVersion);
            if (sExchangeURL.Length > 0) oUserData.oExchangeURL = new Uri(sExchangeURL);
            oUserData.sEmailAddress = sMailaddress;
            oUserData.sLoginname = sLoginname;
            oUserData.sPassword = sLoginPassword;
            try
            {
                ExchangeService UserService = goGetExchangeService(oClientInfo, ref oUserData);
                if (UserService == null) return false;

                // Int32.MaxValue as page size asks for every folder in one page; only class and
                // display name are requested to keep the probe small.
                FolderView oView = new FolderView(Int32.MaxValue);
                oView.Traversal = FolderTraversal.Shallow;
                oView.PropertySet = new PropertySet(FolderSchema.FolderClass, FolderSchema.DisplayName);
                // The results are not used; the call only has to succeed, and any failure lands in
                // the catch blocks below.
                FindFoldersResults findFolderResults = UserService.FindFolders(WellKnownFolderName.Calendar, oView);


                // Even after a successful folder query the test reports false when the user data
                // ends up with no URL, so a connection without a known URL is not accepted.
                if (oUserData.oExchangeURL != null)
                {
                    sExchangeURL = oUserData.oExchangeURL.OriginalString;
                    return true; //Verbindung erfolgreich getestet
                }

                return false;
            }
            catch (ServiceRequestException oException)
            {
                oClientInfo.oErrors.bAdd("Fehler bei Verbindungstest: " + oException.Message);
                return false;
            }
            catch (Exception oException)
            {
                oClientInfo.oErrors.bAdd("Fehler bei Verbindungstest: " + oException.Message);
                return false;
            }

        }
        /// <summary>
        /// Builds user data the same way as the connection test but without a URL and leaves the
        /// discovery to Service.gsGetAutodiscoverUrl.
        /// </summary>
        public static String gsGetAutodiscoverUrl(ClientInfo oClientInfo, String sMailaddress, String sLoginname, String sPassword)
        {
            ExchangeVersion oEWSVersion = goGetEWSVersion(oClientInfo);
            ExchangeUserData oUserData = new ExchangeUserData(oEWSVersion);
            oUserData.sEmailAddress = sMailaddress;
            oUserData.sLoginname = sLoginname;
            oUserData.sPassword = sPassword;

            String sURL = Service.gsGetAutodiscoverUrl(oUserData);


            return sURL;
        }

        /// <summary>
        /// The UseExchangeVersion2010_SP2 flag overrides the ExchangeVersion property. Otherwise
        /// "0" to "4" map to increasing versions, and any other value, including a missing one,
        /// falls back to Exchange2013. Example: flag false and property "2" gives Exchange2010_SP1.
        /// </summary>
        public static ExchangeVersion goGetEWSVersion(ClientInfo oClientInfo)
        {
            if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "UseExchangeVersion2010_SP2", false))
                return ExchangeVersion.Exchange2010_SP2;

            String sEWSVersion = GeneralProperties.gsGetGeneralProperty(oClientInfo, "ExchangeVersion", null);
            switch (sEWSVersion)
            {
                case "0":
                    return ExchangeVersion.Exchange2007_SP1;
                case "1":
                    return ExchangeVersion.Exchange2010;
                case "2":
                    return ExchangeVersion.Exchange2010_SP1;
                case "3":
                    return ExchangeVersion.Exchange2010_SP2;
                case "4":
                    return ExchangeVersion.Exchange2013;
                default:
                    return ExchangeVersion.Exchange2013;
            }
        }

        /// <summary>
        /// Rebuilds the catalog of calendar folders for the mail address's domain: public calendars
        /// first (isPublic=-1), then the user's own mailbox calendars (isPublic=0). Each group's
        /// old rows are deleted just before its new rows are inserted.
        /// </summary>
        public static void gReadAllCalendars(ClientInfo oClientInfo, String sMailaddress, String sLoginname, String sLoginPassword)
        {
            String sExchangeURL = gsGetExchangeURL(oClientInfo);
            ExchangeVersion oEWSVersion = goGetEWSVersion(oClientInfo);
            ExchangeUserData oUserData = new ExchangeUserData(oEWSVersion);
            if (sExchangeURL.Length > 0) oUserData.oExchangeURL = new Uri(sExchangeURL);
            oUserData.sEmailAddress = sMailaddress;
            oUserData.sLoginname = sLoginname;
            oUserData.sPassword = sLoginPassword;
            ExchangeService UserService = goGetExchangeService(oClientInfo, ref oUserData);

            // Connection errors were already recorded by goGetExchangeService, so nothing more is
            // logged here.
            if (UserService == null) return;

            try
            {
                String sDomainName = "";
                // The domain is everything after the first "@"; without an "@", or with nothing
                // after it, the length check skips all database work.
                if(sMailaddress.Contains("@")) sDomainName = sMailaddress.Substring(sMailaddress.IndexOf("@") + 1);
                if(sDomainName.Length> 0)
                {

                    List<Folder> oFolders = new List<Folder>();
                    // Fills oFolders with the whole public folder tree; failures there are only
                    // logged, so the list may be partial or empty.
                    oGetAllFolders(oClientInfo, UserService, oFolders);

                    //Alle PublicFolders in die DB schreiben
                    DataMethods2.glDBDelete(oClientInfo, "TdExchangeFolders", "DomainName=" + sDomainName.gs2Sql() + " AND isPublic=-1 AND FolderType='Calendars'");
                    foreach(Folder oFolder in oFolders)
                    {
                        // An exact type comparison, so only objects whose runtime type is
                        // CalendarFolder itself are stored; other folder types are skipped.
                        if(oFolder.GetType() == typeof(CalendarFolder))
                            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO TdExchangeFolders (DomainName,isPublic,FolderType,FolderID,PublicFolderName) VALUES (" +
                                sDomainName.gs2Sql() + ",-1,'Calendars'," + oFolder.Id.ToString().gs2Sql() + "," + oFolder.DisplayName.gs2Sql()+
                                    ")");
                    }

                    FolderView oView = new FolderView(Int32.MaxValue);
                    // Deep traversal returns every folder below the mailbox root in one call,
                    // unlike the recursive walk used for public folders.
                    oView.Traversal = FolderTraversal.Deep;
                    oView.PropertySet = new PropertySet(FolderSchema.FolderClass, FolderSchema.DisplayName);

                    //Alle privatfolders in die DB schreiben
                    DataMethods2.glDBDelete(oClientInfo, "TdExchangeFolders", "DomainName=" + sDomainName.gs2Sql() + " AND isPublic=0 AND FolderType='Calendars'");
                    FindFoldersResults oResults = UserService.FindFolders(WellKnownFolderName.MsgFolderRoot, oView);
                    foreach (Folder oFolder in oResults)
                    {
                        if (oFolder.GetType() == typeof(CalendarFolder))
                            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO TdExchangeFolders (DomainName,isPublic,FolderType,FolderID,PublicFolderName) VALUES (" +
                                sDomainName.gs2Sql() + ",0,'Calendars'," + oFolder.Id.ToString().gs2Sql() + "," + oFolder.DisplayName.gs2Sql() +
                                    ")");
                    }
                }
            }
            catch(Exception oException)
            {
                // Any failure stops the rebuild at that point and is only written to the event
                // log; the method never reports it to oErrors.
                oClientInfo.LogSysEvent("gReadAllCalendars: "+oException.Message);
            }
            
            
        }
        /// <summary>
        /// Collects each top-level public folder and then its whole subtree into the caller's list.
        /// An exception stops the walk but keeps what was already added.
        /// </summary>
        private static void oGetAllFolders(ClientInfo oClientInfo, ExchangeService oExchangeService, List<Folder> oCompleteListOfFolderIds)
        {
            try
            {
                FolderView oView = new FolderView(Int32.MaxValue);
                FindFoldersResults findFolderResults = oExchangeService.FindFolders(WellKnownFolderName.PublicFoldersRoot, oView);

                foreach (Folder oFolder in findFolderResults)
                {
                    oCompleteListOfFolderIds.Add(oFolder);
                    oFindAllSubFolders(oExchangeService, oFolder.Id, oCompleteListOfFolderIds);
                }
            }
            catch(Exception oException)
            {
                oClientInfo.LogSysEvent("oGetAllFolders: "+oException.Message);
            }
        }
        /// <summary>
        /// Depth-first walk: all direct children of a folder are appended before each child is
        /// descended into. It has no exception handling of its own, so errors surface in
        /// oGetAllFolders.
        /// </summary>
        private static void oFindAllSubFolders(ExchangeService oExchangeService, FolderId oParentFolderId, List<Folder> oCompleteListOfFolderIds)
        {
            FolderView oView = new FolderView(Int32.MaxValue);
            FindFoldersResults subfolderResults = oExchangeService.FindFolders(oParentFolderId, oView);
            oCompleteListOfFolderIds.AddRange(subfolderResults);

            // We need to recursively call ourselves because sub-folders may contain their own sub-folders.
            foreach (Folder oFolder in subfolderResults)
                oFindAllSubFolders(oExchangeService, oFolder.Id, oCompleteListOfFolderIds);
        }
        /// <summary>
        /// Turns the address wizard's saved pages into a new active TdExchangeConnections row. The
        /// connection page supplies the mailbox and login, and the address page supplies
        /// description, owner, direction and scope. Returns false with a message in oErrors on
        /// rejection or failure.
        /// </summary>
        public static Boolean gbSaveAddressConfiguration(ClientInfo oClientInfo)
        {
            try
            {
                String sMode = ClientValues.gsGetClientValue(oClientInfo, "Wizard_ExchangeConfiguration_Mode", "");
                String sConnection = ClientValues.gsGetClientValue(oClientInfo, "Wizard_ExchangeConfiguration_Connection", "");
                // The wizard pages are stored as XML client values; fields are read from them with
                // XPath and default to an empty string when absent.
                String sAddress = ClientValues.gsGetClientValue(oClientInfo, "Wizard_ExchangeConfiguration_Addresses", "");

                String sAddressSyncFromDorrador = XmlFunctions.gsGetXMLText(sAddress, "//cboAddressSyncFromDorrador", "");
                if (sAddressSyncFromDorrador == "All" || sAddressSyncFromDorrador == "Favorites")
                {
                    // Only one active address connection may sync "All" or "Favorites" from the
                    // local side; a second one is rejected before any record is created.
                    if (DataMethods.gbDBExists(oClientInfo, "ExchangeConnectionID", "TdExchangeConnections", "InActive=0 AND AddressSyncFromDorrador IN ('All','Favorites') and SyncDataType='Addresses'"))
                    {
                        oClientInfo.oErrors.bAdd("Es darf nur eine Verbindung für Adressen mit \"Alle\" oder \"Favoriten\" aktiv sein.");
                        return false;
                    }
                }


                Int32 lID = RecordID.glGetNextRecordID(oClientInfo, "tdExchangeConnections");
                DataMethods2.glDBExecute(oClientInfo, "INSERT INTO TdExchangeConnections (ExchangeConnectionID,ConnectionDesc,Mailaddress,LoginPassword,OwnerUserInitial,InActive,CreationDate,CreationUser,SyncDataType,SyncDirection,AddressSyncFromDorrador,TransferPreviousItems,Loginname)" +
                    " VALUES (" + lID + "," + XmlFunctions.gsGetXMLText(sAddress, "//txtConnectionDesc", "").gs2Sql() + "," + XmlFunctions.gsGetXMLText(sConnection, "//txtMailaddress", "").gs2Sql() + ","
                    + gsEncryptPwd(XmlFunctions.gsGetXMLText(sConnection, "//txtLoginPassword", "")).gs2Sql() + "," + XmlFunctions.gsGetXMLText(sAddress, "//cboOwnerUserInitial", "").gs2Sql() + ",0," +
                    DataTools.gsDateTime2Sql(DateTime.Now) + "," + oClientInfo.oClientProperties.sCurrentUser.gs2Sql() + ",'Addresses'," + XmlFunctions.gsGetXMLText(sAddress, "//cboSyncDirection", "").gs2Sql()
                    + "," + XmlFunctions.gsGetXMLText(sAddress, "//cboAddressSyncFromDorrador", "").gs2Sql() + "," + XmlFunctions.gsGetXMLText(sAddress, "//chkTransferPreviousItems", "").gs2Sql()
                    + "," + XmlFunctions.gsGetXMLText(sConnection, "//txtLoginname", "").gs2Sql() + ")");

                // Mode and the address page are cleared only after a successful insert; the
                // connection page value is left in place.
                ClientValues.gbClearClientValue(oClientInfo, "Wizard_ExchangeConfiguration_Mode");
                ClientValues.gbClearClientValue(oClientInfo, "Wizard_ExchangeConfiguration_Addresses");
            }
            catch (Exception oException)
            {
                oClientInfo.oErrors.bAdd(oException.Message);
                return false;
            }

            return true;
        }
        /// <summary>
        /// Calendar counterpart of gbSaveAddressConfiguration with no uniqueness check; it
        /// additionally stores the chosen Exchange folder ID and a resource ID.
        /// </summary>
        public static Boolean gbSaveCalendarConfiguration(ClientInfo oClientInfo)
        {
            try
            {
                String sMode = ClientValues.gsGetClientValue(oClientInfo, "Wizard_ExchangeConfiguration_Mode", "");
                String sConnection = ClientValues.gsGetClientValue(oClientInfo, "Wizard_ExchangeConfiguration_Connection", "");
                // Despite its name, sAddress here holds the calendar page XML.
                String sAddress = ClientValues.gsGetClientValue(oClientInfo, "Wizard_ExchangeConfiguration_Calendar", "");

                Int32 lID = RecordID.glGetNextRecordID(oClientInfo, "tdExchangeConnections");
                DataMethods2.glDBExecute(oClientInfo, "INSERT INTO TdExchangeConnections (ExchangeConnectionID,ConnectionDesc,Mailaddress,LoginPassword,OwnerUserInitial,InActive,CreationDate,CreationUser,SyncDataType,SyncDirection,CalendarExchangeFolderID,ResourceID,TransferPreviousItems,Loginname)" +
                    " VALUES (" + lID + "," + XmlFunctions.gsGetXMLText(sAddress, "//txtConnectionDesc", "").gs2Sql() + "," + XmlFunctions.gsGetXMLText(sConnection, "//txtMailaddress", "").gs2Sql() + ","
                    + gsEncryptPwd(XmlFunctions.gsGetXMLText(sConnection, "//txtLoginPassword", "")).gs2Sql() + "," + XmlFunctions.gsGetXMLText(sAddress, "//cboOwnerUserInitial", "").gs2Sql() + ",0," +
                    DataTools.gsDateTime2Sql(DateTime.Now) + "," + oClientInfo.oClientProperties.sCurrentUser.gs2Sql() + ",'Calendar'," + XmlFunctions.gsGetXMLText(sAddress, "//cboSyncDirection", "").gs2Sql()
                    + "," + XmlFunctions.gsGetXMLText(sAddress, "//cboCalendarExchangeFolderID", "").gs2Sql() + "," + XmlFunctions.gsGetXMLText(sAddress, "//txtResourceID", "").gs2Sql()
                    + "," + XmlFunctions.gsGetXMLText(sAddress, "//chkTransferPreviousItems", "").gs2Sql() + "," + XmlFunctions.gsGetXMLText(sConnection, "//txtLoginname", "").gs2Sql() + ")");

                // As with addresses, the stored mode and calendar page are cleared only when the
                // insert succeeds.
                ClientValues.gbClearClientValue(oClientInfo, "Wizard_ExchangeConfiguration_Mode");
                ClientValues.gbClearClientValue(oClientInfo, "Wizard_ExchangeConfiguration_Calendar");
            }
            catch (Exception oException)
            {
                oClientInfo.oErrors.bAdd(oException.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// The "$_$" prefix marks a value as encrypted so gsDecryptPwd can tell it apart from a
        /// password stored as plain text.
        /// </summary>
        public static String gsEncryptPwd(String sPwd)
        {
            return "$_$" + BasicFunctions.gsEncrypt(sPwd, sKey);
        }
        /// <summary>
        /// Values with the marker have it stripped and are decrypted with sKey; any other value is
        /// returned unchanged.
        /// </summary>
        public static String gsDecryptPwd(String sPwd)
        {
            if (StringFunctions.Left(sPwd, 3) == "$_$")
            {
                sPwd = StringFunctions.Mid(sPwd, 4);
                return BasicFunctions.gsDecrypt(sPwd, sKey);
            }
            else
                return sPwd;
        }
        #region Helper-Methods
        /// <summary>
        /// Produces a plain-text body for an Exchange item. TextBody is tried first, and any
        /// exception there is ignored. Then Body is used, with HTML converted to plain text and
        /// trimmed. If reading Body throws, an error message string is returned instead of an
        /// exception. Otherwise the result is an empty string.
        /// </summary>
        internal static String msGetBodyText(Item oExchange)
        {
            try
            {
                if (oExchange.TextBody != null) return oExchange.TextBody.Text;
            }
            catch
            {
            }
            try
            {
                if (oExchange.Body != null)
                {
                    if (oExchange.Body.BodyType == BodyType.HTML)
                        return StringFunctions.gsConvertHTML2Plain(oExchange.Body.Text).Trim();
                    else
                        if(oExchange.Body.Text != null) return oExchange.Body.Text;
                }
            }
            catch (Exception e)
            {
                return "Fehler aufgetreten:" + e.Message;
            }
            return String.Empty; 
        }
        #endregion
    }

    /// <summary>
    /// Carries connection parameters from configuration into Service. oPassword is filled from
    /// sPassword by goGetExchangeService, and bLogInfo controls whether connection failures are
    /// also written to the system event log.
    /// </summary>
    public class ExchangeUserData
    {
        /// <summary>
        /// Starts as an empty string, so the login name falls back to the e-mail address until one
        /// is set.
        /// </summary>
        private String _sLoginname = "";
        public ExchangeUserData(ExchangeVersion oEWSVersion)
        {
            this.oEWSVersion = oEWSVersion;
        }

        public ExchangeVersion oEWSVersion { get; set; }
        public Int32 lExchangeConnectionID { get; set; }
        public String sEmailAddress { get; set; }
        public String sLoginname
        {
            get
            {
                // When no separate login name is set, the mail address is used as the login.
                if (_sLoginname.bIsNullOrEmpty()) return sEmailAddress;
                else return _sLoginname;
            }
            set { _sLoginname = value; }
        }
        public String sPassword { get; set; }
        public SecureString oPassword{get; set; }
        public Uri oExchangeURL { get; set; }
        public bool bLogInfo { get; set; }
    }
    public class FileLogger
    {
        public class Instance
        {
            /// <summary>
            /// Forwards to the three-argument overload with an empty third argument.
            /// </summary>
            public static void Log(String s1, String s2)
            {
                FileLogger.Instance.Log(s1, s2, "");
            }

            public static void Log(String s1, String s2, String s3)
            {
            }
        }
    }
}
