namespace dorrador.BusinessTasks.Base.MailProvider.Imap
{
    /// <summary>The kind of a result row of the folder-settings check (tsTempMailCheckFolder.CheckResultType).</summary>
    public enum WfMailTestPropertiesResult
    {
        genericInfoCriteria = 0,
        warningCriteria = 1,
        errorCriteria = 2
    }
}
