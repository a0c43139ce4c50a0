using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Accounting.Cost
{
    /// <summary>
    /// Item of Costs: one cost (centre or objective) with its fields in oMember.
    /// </summary>
    public class Cost
    {
        public DynamicObject oMember = new DynamicObject();
    }
}
