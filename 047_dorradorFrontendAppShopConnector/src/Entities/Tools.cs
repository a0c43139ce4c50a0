// Magento 2.3 REST data shapes (search criteria, JSON settings) as far as the connector uses them.
using System.Collections.Generic;
using System.Collections.Specialized;
using Newtonsoft.Json;

namespace dorrador.FrontendApp.ShopConnectorMagento.V2_3.Entities.Tools
{
    /// <summary>
    /// Builds Magento search filters as URL query parameters and serializes request bodies to JSON.
    /// Filters sit in FilterGroups, which SearchCriteria flattens into indexed searchCriteria keys
    /// taken from list positions. Serialize.ToJson runs every body through Converter.Settings,
    /// which drops null members, so nullable fields left unset are not sent.
    /// </summary>
    public class Filter
    {
        public string Field, ConditionType, Value;
        public Filter() { }
        public Filter(string field, string conditionType, string value) { Field = field; ConditionType = conditionType; Value = value; }
    }

    public class FilterGroup
    {
        public List<Filter> Filters { get; set; } = new List<Filter>();
    }

    public class SearchCriteria
    {
        public List<FilterGroup> FilterGroups { get; set; } = new List<FilterGroup>();

        /// <summary>Query parameters in Magento's searchCriteria[filter_groups][g][filters][f][...] form.</summary>
        public NameValueCollection ToNameValueCollection()
        {
            var nv = new NameValueCollection();
            // One group holding two filters gives keys up to
            // searchCriteria[filter_groups][0][filters][1][condition_type]; the indices are the
            // list positions, and an empty group adds no keys.
            for (int g = 0; g < FilterGroups.Count; g++)
                for (int f = 0; f < FilterGroups[g].Filters.Count; f++)
                {
                    var p = $"searchCriteria[filter_groups][{g}][filters][{f}]";
                    nv.Add(p + "[field]", FilterGroups[g].Filters[f].Field);
                    nv.Add(p + "[value]", FilterGroups[g].Filters[f].Value);
                    nv.Add(p + "[condition_type]", FilterGroups[g].Filters[f].ConditionType);
                }
            return nv;
        }
    }

    public static class Serialize
    {
        public static string ToJson(object self) => JsonConvert.SerializeObject(self, Converter.Settings);
    }

    public static class Converter
    {
        /// <summary>
        /// NullValueHandling.Ignore omits members whose value is null instead of writing them as
        /// JSON null.
        /// </summary>
        public static readonly JsonSerializerSettings Settings = new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore };
    }
}

namespace dorrador.FrontendApp.ShopConnectorMagento.V2_3.Entities.Product.Converter { }
