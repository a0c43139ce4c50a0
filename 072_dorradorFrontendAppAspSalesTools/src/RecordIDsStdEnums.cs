namespace dorrador.BusinessTasks.Base.RecordIDs
{
    /// <summary>
    /// Entity IDs of the change log (tsChangeLog settings per entity).
    /// </summary>
    public class RecordIDsStdEnums
    {
        public enum wfStdRecordIDEnum
        {
            Products = 2000
        }
    }
}
