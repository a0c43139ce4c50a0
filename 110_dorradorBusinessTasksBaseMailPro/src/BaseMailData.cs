/*
 * Carries one mail item's state as public, mutable fields: its numeric ID, read and answer state,
 * deletion flag and folder, owner, provider and message IDs, and date. Each constructor fills only
 * a subset, and fields it leaves out keep their defaults (0, false, null, DateTime.MinValue).
 */
using System;

namespace dorrador.BusinessTasks.Base.MailProvider.Imap
{
    public class BaseMailData
    {
        public int lMailID;
        public bool bRead;
        public int lAnswerState;
        public bool bDeleted;
        public int lDeleteFolderID;
        public string sMailOwner;
        public string sMessageProviderID;
        public string sMessageID;
        public DateTime dtMailDate;

        #region constructors

        public BaseMailData()
        {
        }

        public BaseMailData(int lMailID)
        {
            this.lMailID = lMailID;
        }

        /// <summary>
        /// Sets only the ID and the deletion flag, so lDeleteFolderID stays 0.
        /// </summary>
        public BaseMailData(int lMailID, bool bDeleted)
        {
            this.lMailID = lMailID;
            this.bDeleted = bDeleted;
        }

        /// <summary>
        /// The bReadState argument is stored in bRead.
        /// </summary>
        public BaseMailData(int lMailID, int lAnswerState, bool bReadState)
        {
            this.lMailID = lMailID;
            this.lAnswerState = lAnswerState;
            this.bRead = bReadState;
        }

        public BaseMailData(int lMailID, int lAnswerState, bool bReadState, string sMailOwner)
        {
            this.lMailID = lMailID;
            this.lAnswerState = lAnswerState;
            this.bRead = bReadState;
            this.sMailOwner = sMailOwner;
        }

        #endregion
    }
}
