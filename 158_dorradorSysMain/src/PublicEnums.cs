namespace dorrador.Sys.Main
{
    public class PublicEnums
    {
        /// <summary>
        /// Selects which page size setting glGetPageSize reads.
        /// </summary>
        public enum wfEnumPageSize
        {
            wfPageSizeBrowser = 1,
            wfPageSizeReporting = 2
        }
        /// <summary>
        /// The value is passed to SysLocks.gbSetSysLock as the lock mode.
        /// </summary>
        public enum wfEnumSysLockTypes
        {
            wfSysLockTypeShared = 0,
            wfSysLockTypePrivate,
            wfSysLockTypeExclusive
        }
    }
}
