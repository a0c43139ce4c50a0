/*
 * Lists the customers and customer groups tied to a webshop product approval, each as a list kept
 * in oDyn.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class WebshopProductApproval : TypedObject
    {

        public List<Customer> Customers
        {
            get
            {
                // Both lists are created empty and stored on first read, so callers can add
                // entries directly; a non-matching object under the key makes the cast throw.
                if (oDyn.get_oProp("Customers") == null) { oDyn.set_Prop("Customers", new List<Customer>()); }
                return (List<Customer>)oDyn.get_oProp("Customers");
            }
            set { this.oDyn.set_Prop("Customers", value); }
        }

        public List<CustomerGroup> CustomerGroups
        {
            get
            {
                if (oDyn.get_oProp("CustomerGroups") == null) { oDyn.set_Prop("CustomerGroups", new List<CustomerGroup>()); }
                return (List<CustomerGroup>)oDyn.get_oProp("CustomerGroups");
            }
            set { this.oDyn.set_Prop("CustomerGroups", value); }
        }
    }
}
