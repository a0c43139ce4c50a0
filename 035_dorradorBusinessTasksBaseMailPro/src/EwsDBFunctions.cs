/*
 * Reads and writes the database records that link mail folders to an Exchange Web Services
 * account, using the tdMailFolders, tdMailFolderProperties and tdMailFolderTrees tables. All
 * members are static and hold no state of their own; each call gets the connection and error list
 * through the ClientInfo passed in. Folder creation allocates an ID and inserts a row. The other
 * methods are single-value lookups that fall back to 0 or an empty string when no row matches.
 * glGetMainFolder combines three lookups to find the EWS root folder of any folder.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Tools;
using System;
using System.Collections.Generic;
using System.Linq;

namespace dorrador.BusinessTasks.Base.MailProvider.Ews
{
    /// <summary>
    /// Stellt Funktionen zum Zugriff auf die Basisdaten der Mail-Anbindung zu Verfügung.
    /// </summary>
    public class EwsDBFunctions
    {
        /// <summary>
        /// Creates a folder row of type mfEWSSub under lParentFolderID. The sEwsFolderId argument
        /// does not reach the INSERT, so storing the EWS folder ID property is left to other code.
        /// Exceptions are not thrown: the full exception text is added to oClientInfo.oErrors. The
        /// return value is whatever ID was allocated before the failure, or 0 if allocation itself
        /// failed.
        /// </summary>
        internal static int glCreateFolder(ClientInfo oClientInfo, string sOwner, int lParentFolderID, string sFolderName, string sFolderDesc, string sEwsFolderId)
        {
            int lMailFolderID = 0;
            try
            {
                // The ID is taken from the record-ID counter before the insert so that the caller
                // can use it straight away as the new folder's key.
                lMailFolderID = RecordID.glGetNextRecordID(oClientInfo, "tdMailFolders");

                string sSQLQuery;
                QueryParams qparams;

                sSQLQuery = "INSERT INTO tdMailFolders (MailFolderID,MailFolderName,MailFolderDesc,MailFolderType,Owner,ParentFolderID)" + " VALUES " +
                    "(@MailFolderID,@MailFolderName,@MailFolderDesc,@MailFolderType,@Owner,@ParentFolderID)";

                qparams = new QueryParams("MailFolderID", lMailFolderID);
                qparams.AddParamString("MailFolderName", sFolderName);
                qparams.AddParamString("MailFolderDesc", sFolderDesc);
                qparams.AddParamString("MailFolderType", Models.EnumProvider.mfEWSSub.ToString());
                qparams.AddParamString("Owner", sOwner);
                qparams.AddParamInt("ParentFolderID", lParentFolderID);

                DataMethods2.glDBExecutePQ(oClientInfo, sSQLQuery, qparams);
            }
            catch (Exception ex)
            {
                oClientInfo.oErrors.bAdd(ex.ToString());
            }

            return lMailFolderID;
        }

        /// <summary>
        /// Get the FolderId of the Inbox Folder for a given MainFolderId
        /// </summary>
        /// <param name="oClientInfo">ClientInfo Object</param>
        /// <param name="lMainFolderID">The MailFolder Id of the MainDirectory for an exchange mail account</param>
        /// <returns>The FolderId for the Inbox for the given MainFolderId that is of an EWS subfolder containing mails</returns>
        public static int glGetInboxFolderId(ClientInfo oClientInfo, int lMainFolderID)
        {
            // A folder qualifies only if it has two property rows: the inbox flag with value '-1',
            // found by the subquery, and RootFolderID equal to lMainFolderID, found by the outer
            // condition. The result is 0 when no folder matches.
            return DataMethods.glGetDBValue(oClientInfo, "MailFolderID", "tdMailFolderProperties",
                        "MailFolderID in (select MailFolderID from tdMailFolderProperties where PropertyName='" + Models.EWSProperties.EwsInboxFolder + "' AND PropertyValue='-1')" +
                        " AND PropertyName='" + Models.EWSProperties.RootFolderID + "' AND PropertyValue='" + lMainFolderID.ToString() + "'",
                        0, PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        /// <summary>
        /// Gets the MailFolderId of the EWS-Mainfolder (EWS root folder) to which the folder lFolderID belongs.
        /// </summary>
        /// <param name="oClientInfo">reference to a ClientInfo object</param>
        /// <param name="lFolderID">MailFolderId of the folder</param>
        /// <returns>MailFolderId of an ews mail folder on success, lFolderID otherwise.</returns>
        public static int glGetMainFolder(ClientInfo oClientInfo, int lFolderID)
        {
            // Tries three ways in turn and returns at the first success. The first is the folder
            // itself being an mfEWS root. The second is its stored RootFolderID property. The
            // third is a walk up the folder-tree path.
            try
            {
                if (FolderFunctions.gsGetFolderTypeName(oClientInfo, lFolderID) == Models.EnumProvider.mfEWS.ToString())
                    return lFolderID;

                int lMFID = FolderFunctions.glGetMailFolderProperty(oClientInfo, lFolderID, Models.EWSProperties.RootFolderID.ToString());
                if (lMFID > 0)
                    return lMFID;
                
                // The tree path is read for the folder's own owner, and ancestors are matched with
                // that same owner, so roots belonging to other users are never returned.
                string sOwner = FolderFunctions.gsGetFolderOwner(oClientInfo, lFolderID);
                string sFT = DataMethods.gsGetDBValue(oClientInfo, "FolderTree", "tdMailFolderTrees", "MailFolderID=" + lFolderID.ToString() + " AND Owner=" + sOwner.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                string fts = sFT;
                string sWhereMFT = "tdMailFolders.MailFolderType='" + Models.EnumProvider.mfEWS.ToString() +
                    "' AND tdMailFolders.Owner=" + sOwner.gs2Sql();

                // Each pass shortens the path by five characters and checks whether that prefix
                // belongs to an mfEWS folder. For a path "0000100002", the first pass looks up
                // "00001". The loop ends when a root is found or the path becomes empty.
                while (lMFID == 0 && fts != string.Empty)
                {
                    fts = fts.Remove(fts.Length - 5);

                    lMFID = DataMethods.glGetDBValue(oClientInfo, "tdMailFolders.MailFolderID", "tdMailFolders INNER JOIN tdMailFolderTrees ON " +
                        "tdMailFolders.MailFolderID=tdMailFolderTrees.MailFolderID AND " +
                        "tdMailFolders.Owner=tdMailFolderTrees.Owner",
                        DataTools.gsClauseAnd(sWhereMFT, "tdMailFolderTrees.FolderTree=" + fts.gs2Sql()), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                }

                if (lMFID > 0)
                    return lMFID;
            }
            catch (Exception ex)
            {
                // Only the exception message is recorded here, unlike glCreateFolder. On error or
                // no match the caller gets lFolderID back unchanged.
                oClientInfo.oErrors.bAdd(ex.Message);
            }
            return lFolderID;
        }

        /// <summary>
        /// loads the mail folder properties for folder lFolderID.
        /// </summary>
        /// <param name="oClientInfo">reference to a ClientInfo object</param>
        /// <param name="lFolderID">the MailFolderID to get the properties of</param>
        /// <returns>a DynamicObject object containing the properties.</returns>
        public static DynamicObject goLoadFolderProperties(ClientInfo oClientInfo, int lFolderID)
        {
            // The generic property set is extended with the folder name from tdMailFolders. The
            // name is an empty string if no folder row exists.
            DynamicObject doDest = FolderFunctions.goLoadFolderProperties(oClientInfo, lFolderID);
            doDest.set_Prop("MailFolderName", DataMethods.gsGetDBValue(oClientInfo, "MailFolderName", "tdMailFolders", "MailFolderID=" + lFolderID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData));

            return doDest;
        }

        internal static string msGetEwsFolderId(ClientInfo oClientInfo, int lFolderID)
        {
            // Returns the folder's EwsFolderId property value, or an empty string when that
            // property is missing.
            return DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdMailFolderProperties", "PropertyName='" + Models.EWSProperties.EwsFolderId + "' AND MailFolderID=" + lFolderID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        internal static string msGetEwsParentFolderId(ClientInfo oClientInfo, int lFolderID)
        {
            // The join goes from the child's ParentFolderID to the parent's property rows. This
            // returns the parent's EWS folder ID in one query, or an empty string if the parent
            // has none.
            return DataMethods.gsGetDBValue(oClientInfo, "p.PropertyValue",
                "tdMailFolderProperties p INNER JOIN tdMailFolders f ON p.MailFolderID=f.ParentFolderID AND p.PropertyName='" + Models.EWSProperties.EwsFolderId + "'",
                "f.MailFolderID=" + lFolderID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        internal static int mlGetParentFolderId(ClientInfo oClientInfo, int lFolderID)
        {
           // Returns 0 when the folder row does not exist.
           return DataMethods.glGetDBValue(oClientInfo, "ParentFolderID", "tdMailFolders", "MailFolderID=" + lFolderID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
        }
    }
}
