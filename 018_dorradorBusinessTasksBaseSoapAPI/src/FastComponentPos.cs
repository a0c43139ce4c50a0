/*
 * Describes a component position by product numbers rather than IDs: the component's product
 * number, the position's product number and a decimal quantity, all stored under keys in the
 * inherited oDyn store. Until values are set, reads return the defaults passed by each getter.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class FastComponentPos : TypedObject
    {
        public string ComponentProductNumber
        {
            get { return oDyn.get_sProp("ComponentProductNumber", ""); }
            set { oDyn.set_Prop("ComponentProductNumber", value); }
        }


        public string ComponentPosProductNumber
        {
            get { return oDyn.get_sProp("ComponentPosProductNumber", ""); }
            set { oDyn.set_Prop("ComponentPosProductNumber", value); }
        }


        public decimal Quantity
        {
            get { return oDyn.get_cProp("Quantity", 0); }
            set { oDyn.set_Prop("Quantity", value); }
        }


        private void InitVar()
        {
        }


        public FastComponentPos()
        {
            InitVar();
        }
    }
}
