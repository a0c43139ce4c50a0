/*
 * Keeps named application locks as rows of tsClientSysLocks, keyed by the current database, a lock
 * name and an object ID, with a reference count per client. gbSetSysLock repeatedly calls
 * gbCheckSysLock inside a transaction that uses an exclusive table hint, until the lock is free or
 * the timeout passes. It then inserts or counts up its own row and commits. gReleaseSysLock counts
 * down and deletes rows that drop below one. SysLockCol groups several requests, so
 * gbSetSysLockCol can take all of them or none, releasing the taken ones when one fails. Setting
 * and releasing each raise an after event carrying a DynamicObject that describes the lock.
 */
using System;
using System.Collections;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.Sys.Main
{
    /// <summary>
    /// Ordered list of lock requests; gbSetSysLockCol and gReleaseSysLockCol walk the items in the
    /// order they were added.
    /// </summary>
    public class SysLockCol : IEnumerable
    {
        /// <summary>
        /// Holds SysLockColItem objects. The constructor creates it, so enumerating an empty list
        /// works.
        /// </summary>
        Collection mcolItems;

        /// <summary>
        /// Each call appends a new unlocked item, even when the same name and ID are already
        /// listed.
        /// </summary>
        public void gAddSysLock(
            PublicEnums.wfEnumSysLockTypes nLockType,
            string sLockName,
            string sLockID)
        {
            if (mcolItems == null)
                mcolItems = new Collection();

            var oItem = new SysLockColItem();
            oItem.bLocked = false;
            oItem.nLockType = nLockType;
            oItem.sLockName = sLockName;
            oItem.sLockID = sLockID;
            mcolItems.Add(oItem);
        }

        public IEnumerator GetEnumerator()
        {
            return mcolItems.GetEnumerator();
        }

        /// <summary>
        /// Called from the constructor, which gives the instance an empty collection.
        /// </summary>
        void Class_Initialize_Renamed()
        {
            mcolItems = new Collection();
        }

        public SysLockCol()

        {
            Class_Initialize_Renamed();
        }
    }


    /// <summary>
    /// bLocked records whether gbSetSysLockCol took this item's lock, so a rollback releases only
    /// what was taken.
    /// </summary>
    public class SysLockColItem
    {
        public PublicEnums.wfEnumSysLockTypes nLockType;
        public string sLockName;
        public string sLockID;
        public bool bLocked;
    }


    public class SysLocks
    {
        /// <summary>
        /// Uses a default timeout of 5 seconds.
        /// </summary>
        public static bool gbSetSysLock(ClientInfo oClientInfo,
                                       PublicEnums.wfEnumSysLockTypes nLockType,
                                       string sLockName,
                                       string sLockID,
                                       ref string sErrMsg)
        {
            return gbSetSysLock(oClientInfo, nLockType, sLockName, sLockID, ref sErrMsg, 5);
        }

        /// <summary>
        /// Returns false when the lock stays unavailable past lTimeout seconds, leaving the
        /// blocking users' message in sErrMsg; otherwise returns the commit result.
        /// </summary>
        public static bool gbSetSysLock(ClientInfo oClientInfo,
                                        PublicEnums.wfEnumSysLockTypes nLockType,
                                        string sLockName,
                                        string sLockID,
                                        ref string sErrMsg, int lTimeout)
        {
            string sWhere, sFieldList, sValueList;
            DynamicObject oParam;

            // A blank ID is stored as "*". Check and release map blank IDs the same way, so all
            // three methods agree on the key.
            if (string.IsNullOrEmpty(StringFunctions.Trim(sLockID)))
                sLockID = "*";

            DateTime dPass = DateTime.Now;
            while (true)
            {
                // After a successful check the transaction stays open, so the exclusive table hint
                // taken by the check holds until the row below is written and committed.
                oClientInfo.oDataConn.gbBeginTrans(oClientInfo, Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (gbCheckSysLock(oClientInfo, nLockType, sLockName, sLockID, ref sErrMsg, true))
                    break;

                // After a failed check the transaction is committed to drop the table lock before
                // waiting, so other sessions can go on.
                oClientInfo.oDataConn.gbCommitTrans(oClientInfo, Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                // Example: with lTimeout 5, the loop retries every 100 ms until DateDiff reports
                // more than 5 seconds since the first try.
                if (DataTypeFunctions.DateDiff("s", dPass, DateTime.Now) > lTimeout)
                    return false;

                BasicFunctions.DoEvents(100);
            }

            // Unlike the check, the row here is also keyed by ClientID, so each client keeps its
            // own count for the same name and ID.
            sWhere = "ClientID=" + DataTools.gsStr2Sql(oClientInfo.sClientID) + 
                     " AND DatabaseName=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.get_sCurrentDatabase(false)) +
                     " AND LockName=" + DataTools.gsStr2Sql(sLockName) + 
                     " AND LockObjectID=" + DataTools.gsStr2Sql(sLockID);

            if (DataMethods.gbDBExists(oClientInfo, "LockName", "tsClientSysLocks", sWhere, Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
            {
                // Taking a lock that already has a row counts up. A private request also sets
                // LockType to 1 on the existing row.
                var sUpdateList = "LockCount=LockCount+1";
                if (nLockType == PublicEnums.wfEnumSysLockTypes.wfSysLockTypePrivate)
                    sUpdateList += ",LockType=1";

                DataMethods2.glDBUpdate(oClientInfo, "tsClientSysLocks", sUpdateList, sWhere, Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            else
            {
                // A new row starts with LockCount 1 and stores the current user and the numeric
                // value of nLockType.
                sFieldList = "ClientID,DatabaseName,LockName,LockObjectID,UserName,LockType,LockCount";
                sValueList = DataTools.gsStr2Sql(oClientInfo.sClientID) + "," +
                             DataTools.gsStr2Sql(oClientInfo.oClientProperties.get_sCurrentDatabase(false)) + "," +
                             DataTools.gsStr2Sql(sLockName) + "," +
                             DataTools.gsStr2Sql(sLockID) + "," +
                             DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + "," +
                             Convert.ToString((int)nLockType) + ",1";

                DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsClientSysLocks(" + sFieldList + ") VALUES(" + sValueList + ")", Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            }

            oParam = new DynamicObject();
            oParam.set_Prop("LockType", nLockType);
            oParam.set_Prop("LockName", sLockName);
            oParam.set_Prop("LockID", sLockID);
            // Raised inside the open transaction, before the commit.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "SysLocks", "SetSysLock", "", oParam);

            return oClientInfo.oDataConn.gbCommitTrans(oClientInfo, Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        /// <summary>
        /// Checks without the table hint, for callers that only want to know whether the lock is
        /// free.
        /// </summary>
        public static bool gbCheckSysLock(ClientInfo oClientInfo, 
                                          PublicEnums.wfEnumSysLockTypes nLockType,
                                          string sLockName,
                                          string sLockID,
                                          ref string sErrMsg)
        {
            return gbCheckSysLock(oClientInfo, nLockType, sLockName, sLockID, ref sErrMsg, false);
        }

        /// <summary>
        /// Returns true when the lock can be taken. The filter leaves out ClientID, so the rows of
        /// every client count, including the caller's own. On false, sErrMsg names the users
        /// holding rows.
        /// </summary>
        public static bool gbCheckSysLock(ClientInfo oClientInfo,
                                          PublicEnums.wfEnumSysLockTypes nLockType,
                                          string sLockName,
                                          string sLockID,
                                          ref string sErrMsg,
                                          bool bExlusiveLock)
        {
            string sWhere;
            FastRecordset frsLock;
            var sLockUser = "";
            bool bAvailable;
            string sTable = "tsClientSysLocks";

            if (string.IsNullOrEmpty(StringFunctions.Trim(sLockID)))
                sLockID = "*";

            // Only the queries that use sTable get the TABLOCKX hint; the last query below names
            // the table directly.
            if (bExlusiveLock)
                sTable += " WITH (TABLOCKX) ";

            sWhere = "DatabaseName=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.get_sCurrentDatabase(false)) + 
                     " AND LockName=" + DataTools.gsStr2Sql(sLockName) + 
                     " AND LockObjectID=" + DataTools.gsStr2Sql(sLockID);

            bool bLocked = false;

            // Exclusive: free only when no row at all exists for this name and ID, whoever holds
            // it.
            if (nLockType == PublicEnums.wfEnumSysLockTypes.wfSysLockTypeExclusive)
            {
                frsLock = DataMethods.gfrsGetFastRecordset(oClientInfo, "UserName", sTable, sWhere, "", "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (frsLock.EOF)
                    bLocked = true;
                else
                {
                    while (!frsLock.EOF)
                    {
                        if (!string.IsNullOrEmpty(sLockUser))
                            sLockUser += ",";

                        sLockUser += frsLock.get_Fields(0).sValue;
                        
                        frsLock.MoveNext();
                    }

                    sErrMsg = msErrorMessage(oClientInfo, sLockName, sLockID, sLockUser);
                }

                frsLock.Close();

                return bLocked;
            }
            else if (nLockType == PublicEnums.wfEnumSysLockTypes.wfSysLockTypePrivate)
            {
                bAvailable = false;
                // Private: blocked by any row with LockType 2; otherwise blocked only by rows of
                // other users, so a user's own rows do not block.
                frsLock = DataMethods.gfrsGetFastRecordset(oClientInfo, "UserName", sTable, sWhere + " AND LockType=2", "", "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (frsLock.EOF)
                {
                    // When this query finds rows, they supply the user list for the message.
                    frsLock = DataMethods.gfrsGetFastRecordset(oClientInfo, "UserName", sTable, sWhere + " AND UserName<>" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), "", "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (frsLock.EOF)
                        bAvailable = true;
                }
                
                if (!bAvailable)
                {
                    // User names are joined with commas, one entry per row, so a user holding
                    // several rows appears several times.
                    while (!frsLock.EOF)
                    {
                        if (!string.IsNullOrEmpty(sLockUser))
                            sLockUser += ",";

                        sLockUser += frsLock.get_Fields(0).sValue;

                        frsLock.MoveNext();
                    }

                    sErrMsg = msErrorMessage(oClientInfo, sLockName, sLockID, sLockUser);
                }
                
                frsLock.Close();
                
                return bAvailable;
            }
            else
            {
                bAvailable = false;
                // Any other type is blocked only when a row with LockType 2 exists. The follow-up
                // query adds a condition to the same filter, so it can find rows only when the
                // first one did.
                frsLock = DataMethods.gfrsGetFastRecordset(oClientInfo, "UserName", sTable, sWhere + " AND LockType=2", "", "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (frsLock.EOF)
                {
                    frsLock = DataMethods.gfrsGetFastRecordset(oClientInfo, "UserName", "tsClientSysLocks",
                        sWhere + " AND LockType=2" + " AND UserName<>" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), "", "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (frsLock.EOF)
                        bAvailable = true;
                }
                
                if (!bAvailable)
                {
                    while (!frsLock.EOF)
                    {
                        if (!string.IsNullOrEmpty(sLockUser))
                            sLockUser += ",";

                        sLockUser += frsLock.get_Fields(0).sValue;

                        frsLock.MoveNext();
                    }

                    sErrMsg = msErrorMessage(oClientInfo, sLockName, sLockID, sLockUser);
                }
                
                frsLock.Close();
                
            
                return bAvailable;
            }
        }

        /// <summary>
        /// Counts down this client's row and deletes it once LockCount drops below 1, so a lock set
        /// twice needs two releases. It uses no transaction of its own, and releasing a lock that
        /// is not held changes no rows but still raises the event.
        /// </summary>
        public static void gReleaseSysLock(ClientInfo oClientInfo, string sLockName, string sLockID)
        {
            string sWhere;
            DynamicObject oParam;

            if (string.IsNullOrEmpty(StringFunctions.Trim(sLockID)))
                sLockID = "*";

            sWhere = "ClientID=" + DataTools.gsStr2Sql(oClientInfo.sClientID) + 
                     " AND DatabaseName=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.get_sCurrentDatabase(false)) +
                     " AND LockName="  + DataTools.gsStr2Sql(sLockName) +
                     " AND LockObjectID=" + DataTools.gsStr2Sql(sLockID);

            DataMethods2.glDBUpdate(oClientInfo, "tsClientSysLocks", "LockCount = LockCount-1", sWhere, Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // The count condition is appended to the same key, so only this client's row can be
            // deleted here.
            sWhere += " AND LockCount<1";
            DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", sWhere, Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            oParam = new DynamicObject();
            oParam.set_Prop("LockName", sLockName);
            oParam.set_Prop("LockID", sLockID);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "SysLocks", "ReleaseSysLock", "", oParam);
        }

        /// <summary>
        /// Uses a default timeout of 5 seconds for the whole set.
        /// </summary>
        public static bool gbSetSysLockCol(ClientInfo oClientInfo, SysLockCol oSysLockCol, ref string sErrMsg)
        {
            return gbSetSysLockCol(oClientInfo, oSysLockCol, ref sErrMsg, 5);
        }

        /// <summary>
        /// All or nothing: each round tries every item in order. On the first failure it releases
        /// what that round took and starts again. Returns false once lTimeout seconds have passed,
        /// with the last failure's message in sErrMsg.
        /// </summary>
        public static bool gbSetSysLockCol(ClientInfo oClientInfo, SysLockCol oSysLockCol, ref string sErrMsg, int lTimeout)
        {
            bool bSuccess;

            DateTime dPass = DateTime.Now;
            var bLockCol = false;
            while (true)
            {
                bSuccess = true;
                sErrMsg = "";

                foreach (SysLockColItem oSysLockColItem in oSysLockCol)
                {
                    // A timeout of 1 keeps one blocked item from using up the whole wait, although
                    // a single call can still take more than a second.
                    bSuccess = gbSetSysLock(oClientInfo, oSysLockColItem.nLockType,
                        oSysLockColItem.sLockName, oSysLockColItem.sLockID, ref sErrMsg, 1);
                    
                    if (bSuccess)
                        oSysLockColItem.bLocked = true;
                    else
                        break;
                }

                if (bSuccess)
                {
                    sErrMsg = "";
                    bLockCol = true;
                    break;
                }

                // Rollback mode releases only items with bLocked set, undoing this round's
                // count-ups and leaving the other counts alone.
                gReleaseSysLockCol(oClientInfo, oSysLockCol, true);

                if (DataTypeFunctions.DateDiff("s", dPass, DateTime.Now) > lTimeout)
                {
                    return bLockCol;
                }

                BasicFunctions.DoEvents();
            }

            return bLockCol;
        }

        /// <summary>
        /// Without rollback, every item is released whether bLocked is set or not, so this mode
        /// fits a set that gbSetSysLockCol fully took.
        /// </summary>
        public static void gReleaseSysLockCol(ClientInfo oClientInfo, SysLockCol oSysLockCol, bool bRollback = false)
        {
            if (oSysLockCol == null)
                return;

            foreach (SysLockColItem oSysLockColItem in oSysLockCol)
            {
                if (!bRollback || oSysLockColItem.bLocked)
                {
                    gReleaseSysLock(oClientInfo, oSysLockColItem.sLockName, oSysLockColItem.sLockID);
                    oSysLockColItem.bLocked = false;
                }
            }
        }

        /// <summary>
        /// Builds the blocking message. $1 becomes the translated LockDesc from tsSysLocks, or the
        /// lock name when there is none. $2 becomes the user list, each entry looked up in tsUsers
        /// by UserInitials and replaced with UserName, falling back to the entry itself.
        /// </summary>
        static string msErrorMessage(ClientInfo oClientInfo, string sLockName, string sLockID, string sUsers)
        {
            string sTemp = DataMethods.gsGetDBValue(oClientInfo, "LockDesc", "tsSysLocks", "LockName=" + DataTools.gsStr2Sql(sLockName), sLockName, Data.PublicEnums.wfEnumDataSources.wfDataSourceSystem);

            string sMsgText;
            string[] sUsr = StringFunctions.Split(sUsers, ",");
            // One entry (upper bound 0) picks the first text, and several entries pick the second.
            // Example: "AB,CD" splits into two entries with upper bound 1, so the second text is
            // used.
            if (BasicFunctions.UBound(sUsr) == 0)
                sMsgText = Dictionary.gsTranslate(oClientInfo, "$1 ist gesperrt durch den Benutzer $2");
            else
                sMsgText = Dictionary.gsTranslate(oClientInfo, "$1 ist gesperrt durch die Benutzer $2");

            sTemp = Dictionary.gsTranslate(oClientInfo, sTemp);
            sMsgText = StringFunctions.Replace(sMsgText, "$1", sTemp);

            // Runs one lookup per entry, so a list of n users costs n queries.
            for (int i = 0; i <= BasicFunctions.UBound(sUsr); i++)
                sUsr[i] = DataMethods.gsGetDBValue(oClientInfo, "UserName", "tsUsers", "UserInitials=" + DataTools.gsStr2Sql(sUsr[i]), sUsr[i], Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            sMsgText = StringFunctions.Replace(sMsgText, "$2", StringFunctions.Join(sUsr, ","));

            return sMsgText;
        }
    }
}
