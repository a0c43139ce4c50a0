// Magento 2.3 REST order data shapes, with only the members the connector uses.
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace dorrador.FrontendApp.ShopConnectorMagento.V2_3.Entities.Order
{
    /// <summary>
    /// JSON names are snake_case, e.g. IncrementId is increment_id and BaseGrandTotal is
    /// base_grand_total. The nullable members stay null when a field is absent.
    /// </summary>
    [JsonObject(NamingStrategyType = typeof(SnakeCaseNamingStrategy))]
    public class Order
    {
        public int? EntityId { get; set; }
        public string IncrementId { get; set; }
        public int? CustomerId { get; set; }
        public string CustomerEmail { get; set; }
        public string State { get; set; }
        /// <summary>
        /// Timestamps are kept as the text received.
        /// </summary>
        public string CreatedAt { get; set; }
        public string UpdatedAt { get; set; }
        public string OrderCurrencyCode { get; set; }
        public string ShippingDescription { get; set; }
        public decimal? BaseGrandTotal { get; set; }
        public decimal? BaseShippingAmount { get; set; }
        public decimal? BaseShippingInclTax { get; set; }
        public int? BillingAddressId { get; set; }
        public Address BillingAddress { get; set; }
        public Payment Payment { get; set; }
        public List<OrderItem> Items { get; set; }
        public OrderExtensionAttributes ExtensionAttributes { get; set; }
    }

    [JsonObject(NamingStrategyType = typeof(SnakeCaseNamingStrategy))]
    public class Address
    {
        public int? EntityId { get; set; }
        public int? CustomerAddressId { get; set; }
        public string Company { get; set; }
        public string Prefix { get; set; }
        public string Firstname { get; set; }
        public string Lastname { get; set; }
        /// <summary>
        /// The street comes as a list of lines, not a single string.
        /// </summary>
        public List<string> Street { get; set; }
        public string Postcode { get; set; }
        public string City { get; set; }
        public string CountryId { get; set; }
        public string Telephone { get; set; }
        public string VatId { get; set; }
    }

    [JsonObject(NamingStrategyType = typeof(SnakeCaseNamingStrategy))]
    public class Payment
    {
        public string Method { get; set; }
    }

    [JsonObject(NamingStrategyType = typeof(SnakeCaseNamingStrategy))]
    public class OrderItem
    {
        public int? ProductId { get; set; }
        public string Sku { get; set; }
        public string Name { get; set; }
        public string ProductType { get; set; }
        public decimal? QtyOrdered { get; set; }
        public decimal? Price { get; set; }
        public decimal? BasePrice { get; set; }
        public decimal? PriceInclTax { get; set; }
        public decimal? DiscountPercent { get; set; }
        public decimal? DiscountAmount { get; set; }
        /// <summary>
        /// The name is already snake_case and maps to parent_item.
        /// </summary>
        public OrderItem parent_item { get; set; }
    }

    /// <summary>
    /// Has no naming strategy, so each JSON name is given explicitly. The shipping address is
    /// reached through extension_attributes.shipping_assignments[].shipping.address.
    /// </summary>
    public class OrderExtensionAttributes
    {
        [JsonProperty("shipping_assignments")] public List<ShippingAssignment> ShippingAssignments { get; set; }
    }

    public class ShippingAssignment
    {
        [JsonProperty("shipping")] public Shipping Shipping { get; set; }
    }

    public class Shipping
    {
        [JsonProperty("address")] public Address Address { get; set; }
    }

    /// <summary>An order line of a shipment or an invoice.</summary>
    [JsonObject(NamingStrategyType = typeof(SnakeCaseNamingStrategy))]
    public class Item
    {
        /// <summary>
        /// Identifies the order line being shipped or invoiced; Qty is the amount for that line.
        /// </summary>
        public int? OrderItemId { get; set; }
        public decimal? Qty { get; set; }
    }

    /// <summary>
    /// Shipment request body: the order lines and quantities to ship, under "items".
    /// </summary>
    public class OrderShipment
    {
        [JsonProperty("items")] public List<Item> Items { get; set; }
    }

    /// <summary>
    /// Invoice request body with the same items shape as a shipment.
    /// </summary>
    public class OrderInvoice
    {
        [JsonProperty("items")] public List<Item> Items { get; set; }
    }
}
