/*
 * Newtonsoft.Json model of a TSS request: a state, a client_id, and a schema whose standard_v1
 * part holds one receipt. The receipt carries its type plus lists of amounts per VAT rate and per
 * payment type. JsonProperty attributes map the PascalCase properties to the snake_case JSON names
 * when the model is serialized or deserialized.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace dorrador.BusinessTasks.Sales.POS
{
    public class TssRequest
    {
        [JsonProperty("schema")]
        public Schema Schema { get; set; }

        [JsonProperty("state")]
        public string State { get; set; }

        [JsonProperty("client_id")]
        public string ClientId { get; set; }
    }

    public class Schema
    {
        [JsonProperty("standard_v1")]
        public StandardV StandardV { get; set; }
    }

    public class StandardV
    {
        [JsonProperty("receipt")]
        public Receipt Receipt { get; set; }
    }

    public class Receipt
    {
        [JsonProperty("receipt_type")]
        public string ReceiptType { get; set; }

        [JsonProperty("amounts_per_vat_rate")]
        public List<AmountsPerVatRate> AmountsPerVatRate { get; set; }

        [JsonProperty("amounts_per_payment_type")]
        public List<AmountsPerPaymentType> AmountsPerPaymentType { get; set; }
    }

    public class AmountsPerPaymentType
    {
        [JsonProperty("payment_type")]
        public string PaymentType { get; set; }

        /// <summary>
        /// Amount is a string, so it is written to JSON as a string in whatever format is set on
        /// the property.
        /// </summary>
        [JsonProperty("amount")]
        public string Amount { get; set; }
    }

    public class AmountsPerVatRate
    {
        [JsonProperty("vat_rate")]
        public string VatRate { get; set; }

        [JsonProperty("amount")]
        public string Amount { get; set; }
    }

}
