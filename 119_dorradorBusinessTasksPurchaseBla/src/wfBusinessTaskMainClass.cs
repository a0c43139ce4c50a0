namespace dorrador.Sys.AttributesClasses
{
    /// <summary>
    /// Marks the main class of a business task with its task ID.
    /// </summary>
    [System.AttributeUsage(System.AttributeTargets.Class)]
    public class wfBusinessTaskMainClass : System.Attribute
    {
        public int lBusinessTaskID { get; }

        public wfBusinessTaskMainClass(int lBusinessTaskID)
        {
            this.lBusinessTaskID = lBusinessTaskID;
        }
    }
}
