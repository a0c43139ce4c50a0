/*
 * Search criteria for suppliers, kept in the inherited oDyn bag: three string criteria and a
 * nested AddressCondition.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class SupplierCondition : TypedObject
    {


        #region --- Properties ---

        public string SupplierGroup
        {
            get { return oDyn.get_sProp("SupplierGroup"); }
            set { oDyn.set_Prop("SupplierGroup", value); }
        }


        public string AddressGroup
        {
            get { return oDyn.get_sProp("AddressGroup"); }
            set { oDyn.set_Prop("AddressGroup", value); }
        }


        public string SupplierNumber
        {
            get { return oDyn.get_sProp("SupplierNumber"); }
            set { oDyn.set_Prop("SupplierNumber", value); }
        }

      
        public AddressCondition AddressCondition
        {
            // The stored object is cast to AddressCondition on read. Unlike the list properties in
            // the other types, this getter never creates a default object.
            get { return (AddressCondition)oDyn.get_oProp("AddressCondition"); }
            set { oDyn.set_Prop("AddressCondition", value); }
        }
        


        #endregion





    }
}
