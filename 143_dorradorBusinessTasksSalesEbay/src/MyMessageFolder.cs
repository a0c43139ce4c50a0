/*
 * Holds the summary of one message folder copied from the service's folder summary type, with
 * read-only access to its ID, name and message counts. gbInitializeFolderSummaryType is the only
 * way to fill the fields. Until it runs, the properties return defaults.
 */
using System;

using dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Sales.Ebay
{
	public class MyMessageFolder
	{
        #region Felder

        private long mlFolderID;
        private string msFolderName;
        private int mlTotalMessageCount;
        private int mlNewMessageCount;
        private int mlNewAlertCount;

        #endregion Felder

        #region Eigenschaften

        public long lFolderID
        {
            get
            {
                return mlFolderID;
            }
        }

        public string sFolderName
        {
            get
            {
                return msFolderName;
            }
        }

        public int lTotalMessageCount
        {
            get
            {
                return mlTotalMessageCount;
            }
        }

        public int lNewMessageCount
        {
            get
            {
                return mlNewMessageCount;
            }
        }

        public int lNewAlertCount
        {
            get
            {
                return mlNewAlertCount;
            }
        }

        #endregion Eigenschaften

        #region Methoden

        /// <summary>
        /// Folder IDs 0 and 1 get fixed names in place of the service name, and any other ID falls
        /// back to the service's FolderName. For example, ID 0 yields "Posteingang" whatever name
        /// is sent, while ID 5 sent with "Archive" yields "Archive". Counts change only when their
        /// Specified flag is set, and the method always returns true.
        /// </summary>
        public Boolean gbInitializeFolderSummaryType(MyMessagesFolderSummaryType oFolderType)
        {
            if (oFolderType.FolderIDSpecified)
            {
                mlFolderID = oFolderType.FolderID;

                if (oFolderType.FolderID == 0)
                    msFolderName = "Posteingang";
                else if (oFolderType.FolderID == 1)
                    msFolderName = "Postausgang";
            }

            // The check is made on the field, so on a repeated call without a folder ID a name set
            // earlier is kept and the service name is ignored.
            if (string.IsNullOrEmpty(msFolderName))
                msFolderName = oFolderType.FolderName;

            if (oFolderType.TotalMessageCountSpecified)
                mlTotalMessageCount = oFolderType.TotalMessageCount;

            if (oFolderType.NewMessageCountSpecified)
                mlNewMessageCount = oFolderType.NewMessageCount;

            if (oFolderType.NewAlertCountSpecified)
                mlNewAlertCount = oFolderType.NewAlertCount;

            return true;
        }

       
        #endregion Methoden

    }
}
