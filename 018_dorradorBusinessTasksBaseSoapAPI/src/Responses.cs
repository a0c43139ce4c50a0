/*
 * Defines the response envelopes of the SOAP API, each a SoapAPIResponse subclass that adds the
 * payload for one call, if any. Most carry their payload as a public field, either a single object
 * or a List, which stays null until assigned. Several declare no members and convey only what the
 * base type holds. ResponseInventories differs by keeping its list in the inherited oDyn store
 * behind a property.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    // simple generic API responses
    public class ResponseAddPurchaseOrderLock : SoapAPIResponse
    {
    }
    public class ResponseCharge : SoapAPIResponse
    {
        /// <summary>
        /// A public field is serialized directly. If the handler never assigns Charge, the response
        /// carries it as null, and the same holds for every field-based payload in this file.
        /// </summary>
        public Charge Charge;
    }
    public class ResponseCharges : SoapAPIResponse
    {
        public List<Charge> Charges;
    }
    public class ResponseContact : SoapAPIResponse
    {
        public Contact Contact;
    }
    public class ResponseContacts : SoapAPIResponse
    {
        public List<Contact> Contacts;
    }
    public class ResponseContactTitles : SoapAPIResponse
    {
        public List<ContactTitle> ContactTitles;
    }
    public class ResponseInventories : SoapAPIResponse
    {
        /// <summary>
        /// Unlike the field-based responses, the inventory list lives in oDyn. Reading it when
        /// nothing is stored first stores a new empty list, so a fresh response yields an empty
        /// list rather than null, and the setter replaces whatever is stored.
        /// </summary>
        public List<Inventory> Inventories { get { if (this.oDyn.get_oProp("Inventories", null) == null) { this.oDyn.set_Prop("Inventories", new List<Inventory>()); } return (List<Inventory>)this.oDyn.get_oProp("Inventories", null); } set { this.oDyn.set_Prop("Inventories", value);  } }
    }
    public class ResponseMarketingAttributes : SoapAPIResponse
    {
        public List<MarketingAttribute> MarketingAttributes;
    }
    public class ResponseMarketingGroupMembers : SoapAPIResponse
    {
        public List<MarketingGroupMember> MarketingGroupMembers;
    }
    public class ResponseMarketingGroups : SoapAPIResponse
    {
        public List<MarketingGroup> MarketingGroups;
    }
    /// <summary>
    /// This and the other delete responses that follow declare no members, so anything they return
    /// comes from SoapAPIResponse.
    /// </summary>
    public class ResponseDeleteHiringTime : SoapAPIResponse
    {
    }
    public class ResponseDeleteProject : SoapAPIResponse
    {
    }
    public class ResponseDeleteProjectOrderPosition : SoapAPIResponse
    {
    }
    public class ResponseDeleteProjectBudgetsUsage : SoapAPIResponse
    {
    }
    /// <summary>
    /// Like the purchase order lock response, adding a sales order lock returns only the base
    /// response.
    /// </summary>
    public class ResponseAddSalesOrderLock : SoapAPIResponse
    {
    }
    public class ResponseHiringTimes : SoapAPIResponse
    {
        /// <summary>
        /// Plural and singular variants sit side by side. ResponseHiringTimes wraps a list, while
        /// ResponseHiringTime below wraps one record, and the project responses follow the same
        /// split.
        /// </summary>
        public List<HiringTime> HiringTimes;
    }
    public class ResponseHiringTimeTypes : SoapAPIResponse
    {
        public List<HiringTimeType> HiringTimeTypes;
    }
    public class ResponseHiringTime : SoapAPIResponse
    {
        public HiringTime HiringTime;
    }
    public class ResponseProductStockValues : SoapAPIResponse
    {
        public List<ProductStockValue> ProductStockValues;
    }
    public class ResponseProductStockValue : SoapAPIResponse
    {
        public ProductStockValue ProductStockValue;
    }
    public class ResponseAddressGroups : SoapAPIResponse
    {
        public List<AddressGroup> AddressGroups;
    }
    public class ResponseProjectGroups : SoapAPIResponse
    {
        public List<ProjectGroup> ProjectGroups;
    }
    public class ResponseAddresses : SoapAPIResponse
    {
        public List<Address> Addresses;
    }
    public class ResponseAddressIDs : SoapAPIResponse
    {
        /// <summary>
        /// Returns bare integer IDs rather than Address objects as ResponseAddresses does.
        /// </summary>
        public List<int> AddressIDs;
    }
    public class ResponseResourceTypes : SoapAPIResponse
    {
        public List<ResourceType> ResourceTypes;
    }
    public class ResponseResources : SoapAPIResponse
    {
        public List<Resource> Resources;
    }
    public class ResponseProjectOrderPosition : SoapAPIResponse
    {
        public ProjectOrderPosition ProjectOrderPosition;
    }
    public class ResponseProjectBudgetsUsage : SoapAPIResponse
    {
        public ProjectBudgetsUsage ProjectBudgetsUsage;
    }
    public class ResponseProject : SoapAPIResponse
    {
        public Project Project;
    }
    public class ResponseProjectOrderPositions : SoapAPIResponse
    {
        public List<ProjectOrderPosition> ProjectOrderPositions;
    }
    public class ResponseProjectBudgetsUsages : SoapAPIResponse
    {
        public List<ProjectBudgetsUsage> ProjectBudgetsUsages;
    }
    public class ResponseProjects : SoapAPIResponse
    {
        public List<Project> Projects;
    }
    public class ResponseProjectBudgets : SoapAPIResponse
    {
        public List<ProjectBudget> ProjectBudgets;
    }
    public class ResponseProjectActivities : SoapAPIResponse
    {
        public List<ProjectActivity> ProjectActivities;
    }
    public class ResponseProjectStates : SoapAPIResponse
    {
        public List<ProjectState> ProjectStates;
    }
    public class ResponseSalesContact : SoapAPIResponse
    {
        public SalesContact SalesContact;
    }
    public class ResponseSalesContactResults : SoapAPIResponse
    {
        public List<SalesContactResult> SalesContactResults;
    }
    public class ResponseSalesContacts : SoapAPIResponse
    {
        public List<SalesContact> SalesContacts;
    }
    public class ResponseSalesContactTopics : SoapAPIResponse
    {
        public List<SalesContactTopic> SalesContactTopics;
    }
    public class ResponseSalesContactTypes : SoapAPIResponse
    {
        public List<SalesContactType> SalesContactTypes;
    }
    public class ResponseSupplier : SoapAPIResponse
    {
        public Supplier Supplier;
        /// <summary>
        /// Besides the single Supplier, this response has a second list field, ExistingSuppliers,
        /// which like every field here is null unless the handler fills it.
        /// </summary>
        public List<Supplier> ExistingSuppliers;
    }
    public class ResponseUsers : SoapAPIResponse
    {
        public List<User> Users;
    }
}
