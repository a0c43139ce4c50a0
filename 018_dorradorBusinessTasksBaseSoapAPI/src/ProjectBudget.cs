/*
 * Represents a project budget whose ID, number, description, memo and amount are stored by key in
 * the inherited oDyn store. None of these properties has a Specified flag.
 */
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ProjectBudget : TypedObject
    {


        public int BudgetID
        {
            get { return oDyn.get_lProp("BudgetID", 0); }
            set { oDyn.set_Prop("BudgetID", value); }
        }


        public string BudgetNumber
        {
            get { return oDyn.get_sProp("BudgetNumber", ""); }
            set { oDyn.set_Prop("BudgetNumber", value); }
        }


        public string BudgetDesc
        {
            get { return oDyn.get_sProp("BudgetDesc", ""); }
            set { oDyn.set_Prop("BudgetDesc", value); }
        }


        public string Memo
        {
            get { return oDyn.get_sProp("Memo", ""); }
            set { oDyn.set_Prop("Memo", value); }
        }


        public decimal BudgetAmount
        {
            // The amount is read through get_cProp with decimal.Zero as the fallback, so an unset
            // budget reads as 0.
            get { return oDyn.get_cProp("BudgetAmount", decimal.Zero); }
            set { oDyn.set_Prop("BudgetAmount", value); }
        }


    }
}
