/*
 * Enumerations that pick which date field a date condition filters on for addresses, contacts and
 * sales contacts, which active or inactive state a filter accepts, and a lead's result.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public enum wfEnumAddressConditionDateFromFields
    {
        AddressCreationDate,
        AddressChangeDate,
        SalesContactCreationDate,
        SalesContactChangeDate,
        SalesContactDate,
    }

    public enum wfEnumAddressStateFilter
    {
        AllAddresses,
        ActiveAddresses,
        InActiveAddresses,
    }

    public enum wfEnumContactConditionDateFromFields
    {
        ContactCreationDate,
        ContactChangeDate,
    }

    public enum wfEnumContactStateFilter
    {
        AllContacts,
        ActiveContacts,
        InActiveContacts,
    }

    public enum wfEnumLeadResults
    {
        Open,
        Won,
        Lost,
        Expired,
    }

    public enum wfEnumProductStateFilter
    {
        AllProducts,
        ActiveProducts,
        InActiveProducts,
    }

    public enum wfEnumSalesContactConditionDateFromFields
    {
        /// <summary>
        /// No explicit values are given, so each number is the member's position: SalesContactDate
        /// is 0 here but 4 in wfEnumAddressConditionDateFromFields.
        /// </summary>
        SalesContactDate,
        SalesContactCreationDate,
        SalesContactChangeDate,
    }
}
