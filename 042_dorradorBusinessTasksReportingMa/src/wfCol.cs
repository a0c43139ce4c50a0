/*
 * Declares the wfCol enumeration of fifteen named members with implicit integer values.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Reporting.Manufacturing
{
    public enum wfCol
    {
        /// <summary>
        /// Values follow declaration order, ComponentID 0 through TimePerUnit 14, so inserting or
        /// reordering members renumbers every later one.
        /// </summary>
        ComponentID,
        Level,
        ReferenceNumber,
        DescriptionText,
        Name1,
        EntityResources,
        Name2,
        EANNumber,
        CalcQuantity,
        StockProofQuantity,
        ComponentPosUnit,
        TotalTime,
        FixedAll,
        FixedPerProcess,
        TimePerUnit
    }
}
