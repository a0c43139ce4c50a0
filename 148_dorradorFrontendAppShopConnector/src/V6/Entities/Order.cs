/*
 * Data shapes that the shop's order JSON is read into with Newtonsoft.Json. An order carries its
 * addresses, deliveries, payment transactions and line items as nested lists, and its customer as
 * a separate object. Address is declared once under Customer and reused for orders through an
 * empty subclass. Members without a JsonProperty attribute use their own lower-case name as the
 * JSON key.
 */
using System;
using System.Collections.Generic;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Product;
using Newtonsoft.Json;

namespace dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Customer
{
    /// <summary>A customer or order address of the shop.</summary>
    public class Address
    {
        /// <summary>
        /// No member of Address holds this enum, so an Address object does not itself record
        /// whether it is a billing or a shipping address.
        /// </summary>
        public enum AddressType { Billing, Shipping }

        public string id { get; set; }
        public string salutationId { get; set; }
        public string title { get; set; }
        public string company { get; set; }
        public string department { get; set; }
        public string vatId { get; set; }
        public string firstName { get; set; }
        public string lastName { get; set; }
        public string street { get; set; }
        public string additionalAddressLine1 { get; set; }
        public string zipcode { get; set; }
        public string city { get; set; }
        public string phoneNumber { get; set; }
        /// <summary>
        /// A nested object rather than a plain code: Id and Iso arrive together when the JSON
        /// includes the country, and the property stays null when it does not.
        /// </summary>
        public Country country { get; set; }

        public class Country
        {
            [JsonProperty("id")] public string Id { get; set; }
            [JsonProperty("iso")] public string Iso { get; set; }
        }
    }
}

namespace dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Order
{
    /// <summary>An order of the shop (entity "order") with the associations the import asks for.</summary>
    public class OrderEntity
    {
        [JsonProperty("id")] public string Id { get; set; }
        [JsonProperty("orderNumber")] public string OrderNumber { get; set; }
        [JsonProperty("orderDateTime")] public DateTime OrderDateTime { get; set; }
        [JsonProperty("stateId")] public string StateId { get; set; }
        [JsonProperty("currencyId")] public string CurrencyId { get; set; }
        [JsonProperty("amountTotal")] public decimal AmountTotal { get; set; }
        /// <summary>
        /// This is an id only. If the JSON carries the matching Address object, it is in Addresses
        /// under the same id.
        /// </summary>
        [JsonProperty("billingAddressId")] public string BillingAddressId { get; set; }
        [JsonProperty("customerComment")] public string CustomerComment { get; set; }
        [JsonProperty("shippingCosts")] public CalculatedPrice ShippingCosts { get; set; }
        [JsonProperty("orderCustomer")] public OrderCustomer OrderCustomer { get; set; }
        /// <summary>
        /// The four lists start empty, so an order read without one of these keys gives an empty
        /// list to loop over instead of null.
        /// </summary>
        [JsonProperty("addresses")] public List<Address> Addresses { get; set; } = new List<Address>();
        [JsonProperty("deliveries")] public List<Delivery> Deliveries { get; set; } = new List<Delivery>();
        [JsonProperty("transactions")] public List<Transaction> Transactions { get; set; } = new List<Transaction>();
        [JsonProperty("lineItems")] public List<LineItem> LineItems { get; set; } = new List<LineItem>();

        public class CalculatedPrice
        {
            /// <summary>
            /// Nullable, unlike totalPrice: a missing unit price stays null, while a missing total
            /// reads as 0.
            /// </summary>
            public decimal? unitPrice { get; set; }
            public decimal totalPrice { get; set; }
        }

        public class Named
        {
            public string name { get; set; }
        }

        public class Delivery
        {
            public string shippingOrderAddressId { get; set; }
            public Named shippingMethod { get; set; }
        }

        public class Transaction
        {
            public string id { get; set; }
            public Named paymentMethod { get; set; }
        }

        public class LineItem
        {
            public string type { get; set; }
            /// <summary>
            /// Nullable, so a line item without a position stays distinguishable from position 0.
            /// </summary>
            public int? position { get; set; }
            public string referencedId { get; set; }
            public string productId { get; set; }
            /// <summary>
            /// Null unless the JSON nests the product itself; productId is set independently of it.
            /// </summary>
            public ProductEntity product { get; set; }
            public string description { get; set; }
            /// <summary>
            /// Not nullable: a line item read without quantity or unitPrice gets 0 for them.
            /// </summary>
            public int quantity { get; set; }
            public decimal unitPrice { get; set; }
            public CalculatedPrice price { get; set; }
        }
    }

    /// <summary>An address of an order.</summary>
    public class Address : Customer.Address { }

    /// <summary>The customer as the order holds it; customer is the shop account behind it, if any.</summary>
    public class OrderCustomer
    {
        public string id { get; set; }
        public string email { get; set; }
        /// <summary>
        /// Null when the JSON has no nested account. The guest flag is only reachable through this
        /// property, so read it after a null check.
        /// </summary>
        public CustomerAccount customer { get; set; }

        public class CustomerAccount
        {
            [JsonProperty("id")] public string Id { get; set; }
            public bool guest { get; set; }
        }
    }

}

namespace dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Common
{
    /// <summary>A state of a state machine (of an order, its delivery or its payment).</summary>
    public class StateMachineState
    {
        public string id { get; set; }
        public string technicalName { get; set; }
    }
}
