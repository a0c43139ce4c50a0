namespace dorrador.BusinessTasks.Base.MailProvider.Imap
{
    /// <summary>
    /// A folder of the IMAP server as the folder dialog lists it (name, selectable, read-only,
    /// subscribed).
    /// </summary>
    public class ImapFolderProperties
    {
        public string Name { get; set; }
        public bool IsSelectable { get; set; }
        public bool ReadOnly { get; set; }
        public bool Subscribed { get; set; }
    }
}
