namespace dorrador.BusinessTasks.Reporting.WebPortal
{
    /// <summary>
    /// The entity numbers (tsEntities.EntityID) that ratings (tdRatings.EntityID) refer to.
    /// </summary>
    public static class wfEntityIDs
    {
        public const int wfArticle = 2000;
        public const int wfWPText = 5700;
        public const int wfSupportCases = 7600;
    }
}
