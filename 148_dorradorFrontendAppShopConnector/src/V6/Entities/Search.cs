using System.Collections.Concurrent;
using System.Collections.Generic;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Search.Filter;
using Newtonsoft.Json;

namespace dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Search
{
    /// <summary>The body of an Admin API search (POST search/{entity}): filters, sorting and the fields to return.</summary>
    public class SearchRequestBody
    {
        [JsonProperty("filter")] public List<Filter.Filter> Filter { get; set; }
        [JsonProperty("sort")] public List<SortField> Sort { get; set; }
        [JsonProperty("includes")] public ConcurrentDictionary<string, string[]> Includes { get; set; }

        public class SortField
        {
            [JsonProperty("field")] public string Field { get; set; }
            [JsonProperty("order")] public string Order { get; set; }
            [JsonProperty("naturalSorting")] public bool NaturalSorting { get; set; }
        }
    }
}

namespace dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Search.Filter
{
    /// <summary>A search filter; type names the kind the shop applies.</summary>
    public abstract class Filter
    {
        [JsonProperty("type")] public abstract string type { get; }
    }

    /// <summary>field equals value.</summary>
    public class EqualsFilter<T> : Filter
    {
        public EqualsFilter(string sField, T oValue) { field = sField; value = oValue; }
        public override string type => "equals";
        public string field { get; set; }
        public T value { get; set; }
    }

    /// <summary>field equals one of the values.</summary>
    public class EqualsAny<T> : Filter
    {
        public override string type => "equalsAny";
        public string field { get; set; }
        public List<T> value { get; set; }
    }

    /// <summary>The filters joined by operator (AND, OR).</summary>
    public class MutliFilter : Filter
    {
        public MutliFilter(string sOperator, List<Filter> aQueries) { @operator = sOperator; queries = aQueries; }
        public override string type => "multi";
        public string @operator { get; set; }
        public List<Filter> queries { get; set; }
    }

    /// <summary>field within bounds (gt, gte, lt, lte).</summary>
    public class RangeFilter : Filter
    {
        public override string type => "range";
        public string field { get; set; }
        [JsonProperty("parameters")] public Dictionary<string, string> Parameters { get; } = new Dictionary<string, string>();
    }
}
