/*
 * Carries a transactor record across the SOAP API: an integer ID, a name, a description, a
 * customer ID, a print text and an open-items flag. Every property reads and writes a keyed entry
 * in the inherited oDyn store rather than a backing field, so the key string in each getter must
 * match the one in its setter.
 */
using System;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class CentralTransactor : TypedObject
    {
        public Int32 TransactorID
        {
            get { return oDyn.get_lProp("TransactorID", 0); }
            set { oDyn.set_Prop("TransactorID", value); }
        }


        public String TransactorName
        {
            get { return oDyn.get_sProp("TransactorName", ""); }
            set { oDyn.set_Prop("TransactorName", value); }
        }


        public String TransactorDesc
        {
            get { return oDyn.get_sProp("TransactorDesc", ""); }
            set { oDyn.set_Prop("TransactorDesc", value); }
        }


        public Int32 TransactorCustomerID
        {
            get { return oDyn.get_lProp("TransactorCustomerID", 0); }
            set { oDyn.set_Prop("TransactorCustomerID", value); }
        }


        public String PrintText
        {
            get { return oDyn.get_sProp("PrintText", ""); }
            set { oDyn.set_Prop("PrintText", value); }
        }


        /// <summary>
        /// Reads back false when the key was never stored.
        /// </summary>
        public Boolean TakeOpenItems
        {
            get { return oDyn.get_bProp("TakeOpenItems", false); }
            set { oDyn.set_Prop("TakeOpenItems", value); }
        }
    }
}
