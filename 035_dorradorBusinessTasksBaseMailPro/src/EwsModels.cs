using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.MailProvider.Ews.Models
{
    /// <summary>The mail folder types (tdMailFolders.MailFolderType) of an Exchange mailbox: its main folder and the folders below.</summary>
    public enum EnumProvider
    {
        mfEWS,
        mfEWSSub
    }

    /// <summary>The folder properties (tdMailFolderProperties.PropertyName) that tie a database folder to its Exchange folder.</summary>
    public enum EWSProperties
    {
        EwsFolderId,
        RootFolderID,
        EwsInboxFolder,
        EwsDeletedFolder
    }
}

namespace dorrador.BusinessTasks.Base.MailProvider.Ews
{
    /// <summary>tsTempMailCheckFolder.CheckResultType of a step of the folder check.</summary>
    public enum CheckResultType
    {
        Info = 0,
        Hint = 1,
        Error = 2
    }

    public static class FolderFunctionsEws
    {
        /// <summary>The database folder of the mailbox's deleted items (EwsDeletedFolder), 0 when there is none.</summary>
        public static int glGetDeletedFolderId(ClientInfo oClientInfo, int lMainFolderID)
        {
            QueryParams p = new QueryParams("Root", lMainFolderID.ToString());
            return DataMethods.glGetDBValuePQ(oClientInfo, "MailFolderID", "tdMailFolderProperties",
                "MailFolderID IN (SELECT MailFolderID FROM tdMailFolderProperties WHERE PropertyName='EwsDeletedFolder' AND PropertyValue='-1')" +
                " AND PropertyName='RootFolderID' AND PropertyValue=@Root", p, 0);
        }
    }
}
