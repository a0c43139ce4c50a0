/*
 * Carries a budget usage record with its own ID, a ProjectID, a BudgetID, a description and an
 * amount, all kept in the inherited oDyn store. Each value has an XmlIgnore'd Specified companion
 * for XmlSerializer. A companion reads true when its flag was set or when the value's key is
 * present, so assigning any value is enough to have it serialized.
 */
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ProjectBudgetsUsage : TypedObject
    {


        public int ProjectBudgetsUsageID
        {
            get { return oDyn.get_lProp("ProjectBudgetsUsageID", 0); }
            set { oDyn.set_Prop("ProjectBudgetsUsageID", value); }
        }
        /// <summary>
        /// Because the key check is ORed in, an ID explicitly assigned as 0 still counts as
        /// specified. An ID that was never assigned reads 0 and unspecified.
        /// </summary>
        [XmlIgnore]
        public bool ProjectBudgetsUsageIDSpecified
        {
            get { return oDyn.get_bProp("ProjectBudgetsUsageIDSpecified", false) || oDyn.bPropExists("ProjectBudgetsUsageID"); }
            set { oDyn.set_Prop("ProjectBudgetsUsageIDSpecified", value); }
        }


        public int ProjectID
        {
            get { return oDyn.get_lProp("ProjectID", 0); }
            set { oDyn.set_Prop("ProjectID", value); }
        }
        [XmlIgnore]
        public bool ProjectIDSpecified
        {
            get { return oDyn.get_bProp("ProjectIDSpecified", false) || oDyn.bPropExists("ProjectID"); }
            set { oDyn.set_Prop("ProjectIDSpecified", value); }
        }


        public int BudgetID
        {
            get { return oDyn.get_lProp("BudgetID", 0); }
            set { oDyn.set_Prop("BudgetID", value); }
        }
        [XmlIgnore]
        public bool BudgetIDSpecified
        {
            get { return oDyn.get_bProp("BudgetIDSpecified", false) || oDyn.bPropExists("BudgetID"); }
            set { oDyn.set_Prop("BudgetIDSpecified", value); }
        }


        public string BudgetUsageDesc
        {
            get { return oDyn.get_sProp("BudgetUsageDesc", ""); }
            set { oDyn.set_Prop("BudgetUsageDesc", value); }
        }
        [XmlIgnore]
        public bool BudgetUsageDescSpecified
        {
            get { return oDyn.get_bProp("BudgetUsageDescSpecified", false) || oDyn.bPropExists("BudgetUsageDesc"); }
            set { oDyn.set_Prop("BudgetUsageDescSpecified", value); }
        }


        public decimal BudgetUsageAmount
        {
            // Read through get_cProp with decimal.Zero as the fallback, the same way ProjectBudget
            // reads its amount.
            get { return oDyn.get_cProp("BudgetUsageAmount", decimal.Zero); }
            set { oDyn.set_Prop("BudgetUsageAmount", value); }
        }
        [XmlIgnore]
        public bool BudgetUsageAmountSpecified
        {
            get { return oDyn.get_bProp("BudgetUsageAmountSpecified", false) || oDyn.bPropExists("BudgetUsageAmount"); }
            set { oDyn.set_Prop("BudgetUsageAmountSpecified", value); }
        }


    }
}
